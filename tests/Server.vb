Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Runs the built Zaldero.exe under mono as the README starts it, from a copy of the shipped
''' data/ and htdocs/ with a free port in httpd.cfg, and talks to it over loopback and its console.
''' </summary>
Public Class Server
    Implements IDisposable
    ''' <summary>
    ''' Latin-1 maps each byte 0 to 255 to one character and back, so raw answer bytes, compressed
    ''' ones included, survive as a String.
    ''' </summary>
    Public Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    ''' <summary>
    ''' Each instance gets its own folder, which Dispose deletes.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "zaldero-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Port As Integer
    Public ReadOnly Program As Process
    Private ReadOnly Output As New StringBuilder

    Public Sub New()
        Dim Built As String = AppDomain.CurrentDomain.BaseDirectory
        For Each Shipped As String In Directory.GetFiles(Built, "*", SearchOption.AllDirectories)
            ' Only a leading "/" is trimmed and the prefixes use "/", so the copy relies on mono's
            ' forward-slash paths.
            Dim Relative As String = Shipped.Substring(Built.Length).TrimStart("/"c)
            If Relative.StartsWith("data/") Or Relative.StartsWith("htdocs/") Then
                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Folder, Relative)))
                File.Copy(Shipped, Path.Combine(Folder, Relative))
            End If
        Next
        ' Port 0 makes the system pick a free port; the probe is stopped right away so Zaldero can
        ' bind that port.
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Port = DirectCast(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
        ' This works only while the shipped httpd.cfg holds exactly "port=8080"; otherwise Replace
        ' changes nothing and the server keeps its own port.
        Edit("data/conf/httpd.cfg", "port=8080", "port=" & Port)
        ' The working directory is the copy, so the server's relative data/ and htdocs/ paths
        ' resolve there. Standard input feeds Type; standard output feeds WaitFor.
        Program = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(Built, "Zaldero.exe") & """") With {
            .WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        AddHandler Program.OutputDataReceived, Sub(sender, e) Log(e.Data)
        Program.BeginOutputReadLine()
        ' The constructor returns only after the server reports this port, or WaitFor fails after
        ' 20 seconds.
        WaitFor("listening for connections on port " & Port)
    End Sub

    Private Sub Log(ByVal Line As String)
        SyncLock Output
            Output.AppendLine(Line)
        End SyncLock
    End Sub

    ''' <summary>Replaces text in a file of the run folder.</summary>
    Public Sub Edit(ByVal Name As String, ByVal OldText As String, ByVal NewText As String)
        ' Every occurrence is replaced; if OldText is absent, the file is rewritten unchanged.
        Write(Name, Read(Name).Replace(OldText, NewText))
    End Sub

    Public Function Read(ByVal Name As String) As String
        Return File.ReadAllText(Path.Combine(Folder, Name))
    End Function

    Public Sub Write(ByVal Name As String, ByVal Text As String)
        File.WriteAllText(Path.Combine(Folder, Name), Text)
    End Sub

    ''' <summary>Types a command at the console; WaitFor then sees only what came after it.</summary>
    Public Sub Type(ByVal Command As String)
        SyncLock Output
            ' Clearing before the command keeps earlier output from satisfying the next WaitFor.
            Output.Clear()
        End SyncLock
        Program.StandardInput.WriteLine(Command)
        Program.StandardInput.Flush()
    End Sub

    Public Sub WaitFor(ByVal Text As String)
        ' The output is polled every 50 ms for up to 20 seconds.
        Dim Until As Date = Now.AddSeconds(20)
        Do Until Now > Until
            SyncLock Output
                If Output.ToString().Contains(Text) Then Return
            End SyncLock
            Threading.Thread.Sleep(50)
        Loop
        SyncLock Output
            ' The failure message carries everything captured since the last Type, to show what
            ' the server printed instead.
            Assert.Fail("No """ & Text & """ in the console output: " & Output.ToString())
        End SyncLock
    End Sub

    ''' <summary>Opens a connection and sends a request head with a Host line.</summary>
    Public Function Send(ByVal Page As String, Optional ByVal Host As String = "127.0.0.1", Optional ByVal Headers As String = "") As TcpClient
        ' With a 10-second ReceiveTimeout, a read that gets nothing throws instead of hanging the
        ' test.
        Dim Client As New TcpClient("127.0.0.1", Port) With {.ReceiveTimeout = 10000}
        ' The final CRLF ends the head, so each line in Headers must end with its own CRLF.
        Dim Head As Byte() = Latin1.GetBytes("GET " & Page & " HTTP/1.0" & vbCrLf & "Host: " & Host & vbCrLf & Headers & vbCrLf)
        Client.GetStream().Write(Head, 0, Head.Length)
        Return Client
    End Function

    ''' <summary>Reads the answer up to its Content-Length, as Latin-1 text, and closes.</summary>
    Public Shared Function Answer(ByVal Client As TcpClient) As String
        Dim Got As New StringBuilder
        Dim Buffer(8191) As Byte
        Dim Count As Integer
        Using Client
            Do
                Dim Text As String = Got.ToString()
                Dim HeadEnd As Integer = Text.IndexOf(vbCrLf & vbCrLf)
                If HeadEnd > 0 Then
                    ' Once the whole head has arrived, Content-Length gives how much body to wait
                    ' for; for example, a 5-byte body needs HeadEnd + 4 + 5 characters.
                    Dim Length As Integer = CInt(RegularExpressions.Regex.Match(Text, "Content-Length: (\d+)").Groups(1).Value)
                    ' Bytes past the announced length are dropped from the result.
                    If Text.Length >= HeadEnd + 4 + Length Then Return Text.Substring(0, HeadEnd + 4 + Length)
                End If
                ' Read returns 0 when the server closes; the loop then ends and whatever arrived
                ' is returned.
                Count = Client.GetStream().Read(Buffer, 0, Buffer.Length)
                Got.Append(Latin1.GetString(Buffer, 0, Count))
            Loop Until Count = 0
        End Using
        Return Got.ToString()
    End Function

    Public Function Request(ByVal Page As String, Optional ByVal Host As String = "127.0.0.1", Optional ByVal Headers As String = "") As String
        Return Answer(Send(Page, Host, Headers))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Tests that typed "exit" have already seen the process end; any other server is killed
        ' before its folder is deleted.
        If Not Program.HasExited Then Program.Kill()
        Program.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class
