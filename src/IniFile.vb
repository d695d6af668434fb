''' <summary>
''' Reads a settings file of [section] headers and key=value lines as the Windows profile
''' functions do: section and key are matched case-insensitively, the value is trimmed, and the
''' default comes back when the file, the section or the key is missing.
''' </summary>
Public Class IniFile
    Private ReadOnly FileName As String

    Public Sub New(ByVal FileName As String)
        Me.FileName = FileName
    End Sub

    Public Function GetString(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        Dim InSection As Boolean = False
        Dim IntEq As Integer
        If IO.File.Exists(FileName) = False Then Return DefaultValue
        For Each StrLine As String In IO.File.ReadAllLines(FileName, System.Text.Encoding.Default)
            StrLine = Trim(StrLine)
            IntEq = InStr(StrLine, "=")
            If Left(StrLine, 1) = "[" And Right(StrLine, 1) = "]" Then
                InSection = String.Equals(Trim(Mid(StrLine, 2, Len(StrLine) - 2)), Section, StringComparison.OrdinalIgnoreCase)
            ElseIf InSection And IntEq > 1 Then
                If String.Equals(Trim(Left(StrLine, IntEq - 1)), Key, StringComparison.OrdinalIgnoreCase) Then
                    Return Trim(Mid(StrLine, IntEq + 1))
                End If
            End If
        Next
        Return DefaultValue
    End Function
End Class
