''' <summary>
''' Requests to one running server whose configuration the tests leave as shipped.
''' </summary>
Public Class ServingTests
    Implements IClassFixture(Of Server)
    ''' <summary>
    ''' IClassFixture shares one Server, with one folder, among all tests in this class, so files
    ''' written by one test stay in place for the others.
    ''' </summary>
    Private ReadOnly Zaldero As Server

    Public Sub New(ByVal Zaldero As Server)
        Me.Zaldero = Zaldero
    End Sub

    <Fact>
    Public Sub ServesTheIndexPageAndThe404Page()
        Dim Index As String = Zaldero.Request("/")
        Assert.StartsWith("HTTP/1.0 200 OK", Index)
        Assert.Contains("Content-Type: text/html", Index)
        ' Everything after the blank line must be exactly the file.
        Assert.EndsWith(vbCrLf & vbCrLf & Zaldero.Read("htdocs/index.html"), Index)
        Dim Missing As String = Zaldero.Request("/nothing-here.html")
        Assert.StartsWith("HTTP/1.0 404 Not Found", Missing)
        Assert.EndsWith(vbCrLf & vbCrLf & Zaldero.Read("data/e_page/404.e_page"), Missing)
    End Sub

    <Fact>
    Public Sub ServesAFileFromASubfolderByteForByte()
        ' The space in "read me.txt" is requested as %20, so the server has to decode the path.
        Directory.CreateDirectory(Path.Combine(Zaldero.Folder, "htdocs/docs"))
        Zaldero.Write("htdocs/docs/read me.txt", "Hello")
        ' 8192 bytes: one byte short of the chunk that BeginTransfer reads at a time.
        Dim Bytes As Byte() = Enumerable.Range(0, 8192).Select(Function(i) CByte(i Mod 256)).ToArray()
        File.WriteAllBytes(Path.Combine(Zaldero.Folder, "htdocs/docs/bytes.png"), Bytes)
        Dim Text As String = Zaldero.Request("/docs/read%20me.txt")
        Assert.StartsWith("HTTP/1.0 200 OK", Text)
        ' The expected text fixes the order of the last header lines and an exact 5-byte body.
        Assert.EndsWith("Content-Length: 5" & vbCrLf & "Connection: close" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "Hello", Text)
        Dim Image As String = Zaldero.Request("/docs/bytes.png")
        Assert.Contains("Content-Length: 8192", Image)
        Assert.EndsWith("Content-Type: image/png" & vbCrLf & vbCrLf & Server.Latin1.GetString(Bytes), Image)
        Zaldero.Write("htdocs/docs/empty.txt", "")
        Dim Empty As String = Zaldero.Request("/docs/empty.txt")
        Assert.StartsWith("HTTP/1.0 200 OK", Empty)
        ' An empty file still gets a full head with Content-Length 0 and the blank line, with
        ' nothing after it.
        Assert.EndsWith("Content-Length: 0" & vbCrLf & "Connection: close" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf, Empty)
    End Sub

    <Fact>
    Public Sub KeepsRequestsInsideHtdocsAndLogsThem()
        ' secret.txt lies in the run folder, one level above htdocs.
        Zaldero.Write("secret.txt", "Secret")
        ' "/../" would reach secret.txt if the path were not kept inside htdocs.
        Dim Outside As String = Zaldero.Request("/../secret.txt")
        Assert.StartsWith("HTTP/1.0 404 Not Found", Outside)
        Assert.EndsWith(Zaldero.Read("data/e_page/404.e_page"), Outside)
        Zaldero.Request("/")
        Dim Log As String = Zaldero.Read("data/logs/Access.log")
        ' The 404 line ends with " - " and no path, while the served page is logged with its full
        ' backslash-joined path under Folder.
        Assert.Contains("[127.0.0.1] 404 File not Found - " & vbCrLf, Log)
        Assert.Contains("[127.0.0.1] Request for - " & Zaldero.Folder & "\htdocs\index.html" & vbCrLf, Log)
    End Sub

    <Fact>
    Public Sub ServesEnabledVirtualHostsOnly()
        ' The virtual host's folder lies outside htdocs and is given by its absolute path.
        Dim Site As String = Path.Combine(Zaldero.Folder, "site")
        Directory.CreateDirectory(Site)
        Zaldero.Write("site/home.html", "Home")
        ' No reload_cfg is typed, so the test expects the new vhost.cfg to take effect at once.
        Zaldero.Write("data/conf/vhost.cfg",
            "[on.test:80]" & vbCrLf & "htdocs=" & Site & vbCrLf & "indexpage=home.html" & vbCrLf & "enabled=1" & vbCrLf &
            "[off.test:80]" & vbCrLf & "htdocs=" & Site & vbCrLf & "enabled=0" & vbCrLf)
        ' The Host value carries the port, as the section names do.
        Dim Enabled As String = Zaldero.Request("/", "on.test:80")
        Assert.StartsWith("HTTP/1.0 200 OK", Enabled)
        Assert.EndsWith(vbCrLf & vbCrLf & "Home", Enabled)
        Dim Disabled As String = Zaldero.Request("/", "off.test:80")
        ' A host with enabled=0 gets the 403 page rather than its site.
        Assert.StartsWith("HTTP/1.0 403 Unauthorized", Disabled)
        Assert.EndsWith(vbCrLf & vbCrLf & Zaldero.Read("data/e_page/403.e_page"), Disabled)
    End Sub

    <Fact>
    Public Sub AnswersEveryRequestWhenAllWorkersAreBusy()
        ' 20 requests for one file sent together, then 20 more while the workers that served the
        ' first still hold their slots.
        For Round As Integer = 1 To 2
            ' Send writes each request at once, so all 20 are waiting before the first answer is
            ' read.
            Dim Clients = Enumerable.Range(0, 20).Select(Function(n) Zaldero.Send("/")).ToArray()
            For Each Client In Clients
                ' Every answer has to end with the page, so no request is dropped or cut short
                ' while workers are busy.
                Assert.EndsWith(Zaldero.Read("htdocs/index.html"), Server.Answer(Client))
            Next
        Next
    End Sub
End Class
