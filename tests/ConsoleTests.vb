Imports System.IO.Compression

''' <summary>
''' Console commands typed into a server of each test's own.
''' </summary>
Public Class ConsoleTests
    ''' <summary>
    ''' Only the answer to "threadstate 0" is awaited; Type clears the captured output first, so the
    ''' bare "threadstate" cannot satisfy it. "Suspended" is the state of a worker that has not yet
    ''' been handed a request.
    ''' </summary>
    <Fact>
    Public Sub AnswersThreadstateAndClsAndExitsWithCode0()
        Using Zaldero As New Server
            Zaldero.Type("threadstate")
            Zaldero.Type("threadstate 0")
            Zaldero.WaitFor("Thread #0 State: Suspended")
            Zaldero.Type("cls")
            ' The cleared console is detected by the version banner appearing again after "cls"
            ' was typed.
            Zaldero.WaitFor("Zaldero V.0.5.1 ALPHA")
            ' data/temp holds no compressed file here.
            Zaldero.Type("exit")
            ' WaitForExit(20000) returns False if the process is still running after 20 seconds,
            ' so a hung exit fails the assertion instead of blocking the test.
            Assert.True(Zaldero.Program.WaitForExit(20000))
            Assert.Equal(0, Zaldero.Program.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub RefusesBannedAddressesAfterReloadCfg()
        Using Zaldero As New Server
            Zaldero.Write("data/conf/banned.cfg", "127.0.0.1" & vbCrLf)
            ' Compression is switched on so the test can check that the 403 goes out uncompressed
            ' even though the client offers deflate.
            Zaldero.Edit("data/conf/httpd.cfg", "compression=False", "compression=True")
            Zaldero.Type("reload_cfg")
            ' Type cleared the output, so "Reloaded" here can only come from this reload_cfg, and
            ' the next request sees the new files.
            Zaldero.WaitFor("Reloaded")
            Dim Banned As String = Zaldero.Request("/", Headers:="Accept-Encoding: deflate" & vbCrLf)
            Assert.StartsWith("HTTP/1.0 403 Unauthorized", Banned)
            Assert.DoesNotContain("Content-Encoding", Banned)
            Assert.EndsWith(Zaldero.Read("data/e_page/403.e_page"), Banned)
            ' An empty banned list plus a second reload must let the same client through, so the
            ' ban comes from the file rather than from state kept after the first refusal.
            Zaldero.Write("data/conf/banned.cfg", "")
            Zaldero.Type("reload_cfg")
            Zaldero.WaitFor("Reloaded")
            Assert.StartsWith("HTTP/1.0 200 OK", Zaldero.Request("/"))
        End Using
    End Sub

    <Fact>
    Public Sub CompressesHtmlAsTheClientAsksAndExitDeletesTheTempFiles()
        Using Zaldero As New Server
            Zaldero.Edit("data/conf/httpd.cfg", "compression=False", "compression=True")
            Zaldero.Type("reload_cfg")
            Zaldero.WaitFor("Reloaded")
            ' The expected tail is the last header line, the blank line, and then the file
            ' unchanged.
            Dim Page As String = "Content-Type: text/html" & vbCrLf & vbCrLf & Zaldero.Read("htdocs/index.html")
            ' A client that accepts neither gzip nor deflate gets the page as it is.
            Assert.EndsWith(Page, Zaldero.Request("/"))
            ' With no temp folder compression fails, and the page goes out as it is.
            Directory.Delete(Path.Combine(Zaldero.Folder, "data/temp"), True)
            ' The client asks for deflate here, but with data/temp gone the page still has to come
            ' back uncompressed.
            Assert.EndsWith(Page, Zaldero.Request("/", Headers:="Accept-Encoding: deflate" & vbCrLf))
            Directory.CreateDirectory(Path.Combine(Zaldero.Folder, "data/temp"))
            Dim Deflated As String = Zaldero.Request("/", Headers:="Accept-Encoding: deflate" & vbCrLf)
            Assert.Contains("Content-Encoding: deflate", Deflated)
            ' The inflated body is the file followed by five spaces, so the test pins those extra
            ' trailing bytes exactly.
            Assert.Equal(Zaldero.Read("htdocs/index.html") & "     ", Body(Deflated, False))
            ' Pages compressed at the same time each come back as their own, byte for byte.
            Dim Clients(29) As Net.Sockets.TcpClient
            ' Each page holds its own number and non-ASCII characters, so a mix-up between pages
            ' compressed at once, or a wrong text encoding, changes the bytes compared below.
            For n As Integer = 0 To 29
                Zaldero.Write("htdocs/p" & n & ".html", "<p>" & n & " café €</p>")
                ' All 30 requests are sent before any answer is read, so their compressions can
                ' overlap on the server.
                Clients(n) = Zaldero.Send("/p" & n & ".html", Headers:="Accept-Encoding: gzip, deflate" & vbCrLf)
            Next
            For n As Integer = 0 To 29
                Dim Zipped As String = Server.Answer(Clients(n))
                Assert.Contains("Content-Type: text/html" & vbCrLf & "Content-Encoding: gzip", Zipped)
                ' The file is read back as Latin-1, as Body decodes, so the comparison is byte for
                ' byte.
                Assert.Equal(File.ReadAllText(Path.Combine(Zaldero.Folder, "htdocs/p" & n & ".html"), Server.Latin1) & "     ", Body(Zipped, True))
            Next
            ' The compressed files still exist while the server runs; only the exit at 287 must
            ' remove them, as 289 checks.
            Assert.NotEmpty(Directory.GetFiles(Path.Combine(Zaldero.Folder, "data/temp"), "compressed*.out"))
            Zaldero.Type("exit")
            Assert.True(Zaldero.Program.WaitForExit(20000))
            Assert.Empty(Directory.GetFiles(Path.Combine(Zaldero.Folder, "data/temp"), "compressed*.out"))
        End Using
    End Sub

    ''' <summary>The body of an answer, inflated with gzip or deflate, as Latin-1 text.</summary>
    Private Shared Function Body(ByVal Answer As String, ByVal Gzip As Boolean) As String
        ' The body starts four characters after the first CRLF CRLF; Latin-1 turns the text back
        ' into the exact bytes that Answer received.
        Dim Compressed As New MemoryStream(Server.Latin1.GetBytes(Answer.Substring(Answer.IndexOf(vbCrLf & vbCrLf) + 4)))
        ' Gzip answers carry a gzip header, while "deflate" is read as raw deflate data by
        ' DeflateStream.
        Dim Inflating As Stream = If(Gzip, New GZipStream(Compressed, CompressionMode.Decompress), New DeflateStream(Compressed, CompressionMode.Decompress))
        Using Inflated As New StreamReader(Inflating, Server.Latin1)
            Return Inflated.ReadToEnd()
        End Using
    End Function
End Class
