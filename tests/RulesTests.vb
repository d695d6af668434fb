''' <summary>
''' Settings files and the request head, read in-process.
''' </summary>
Public Class RulesTests
    <Fact>
    Public Sub IniFileMatchesSectionAndKeyInAnyCaseAndFallsBackToTheDefault()
        Dim Name As String = Path.GetTempFileName()
        ' [Other] has its own port=1 before [Main], so a match has to come from the right section.
        ' The spaces around " Port = 8080 " test that both key and value are trimmed.
        File.WriteAllText(Name, "[Other]" & vbCrLf & "port=1" & vbCrLf & "[Main]" & vbCrLf & " Port = 8080 " & vbCrLf)
        Dim Ini As New IniFile(Name)
        Assert.Equal("8080", Ini.GetString("main", "PORT", "d"))
        Assert.Equal("d", Ini.GetString("main", "htdocs", "d"))
        Assert.Equal("d", Ini.GetString("none", "port", "d"))
        File.Delete(Name)
        ' With the file deleted, even a key that existed falls back to the default.
        Assert.Equal("d", Ini.GetString("main", "port", "d"))
    End Sub

    <Fact>
    Public Sub ParseWebHeadSplitsTheRequestHead()
        Dim Head As New Web
        Head.ParseWebHead("POST /a.htm?x=1 HTTP/1.1" & vbCrLf & "Host: site:8080" & vbCrLf &
            "Accept-Encoding: gzip, deflate" & vbCrLf & "Content-Length: 10" & vbCrLf & vbCrLf)
        Assert.Equal("POST", Head.RequestType)
        Assert.Equal("/a.htm", Head.page)
        Assert.Equal("x=1", Head.FormData)
        Assert.Equal("site:8080", Head.Host)
        Assert.Equal("gzip, deflate", Head.Encoding)
        Assert.Equal("12", Head.ContentLen)
        ' A head without an Accept-Encoding line gives an empty Encoding, not the last head's.
        Head.ParseWebHead("GET / HTTP/1.0" & vbCrLf & "Host: site" & vbCrLf & vbCrLf)
        Assert.Equal("", Head.Encoding)
    End Sub

    <Fact>
    Public Sub DecodeURLDecodesPercentCodesAndPlus()
        ' Both "%20" and "+" have to become a space.
        Assert.Equal("a b c", New Web().DecodeURL("a%20b+c"))
    End Sub
End Class
