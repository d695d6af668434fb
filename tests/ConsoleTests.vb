Imports System.IO.Compression

''' <summary>
''' Console commands typed into a server of each test's own.
''' </summary>
Public Class ConsoleTests
    <Fact>
    Public Sub AnswersThreadstateAndClsAndExitsWithCode0()
        Using Zaldero As New Server
            Zaldero.Type("threadstate 0")
            Zaldero.WaitFor("Thread #0 State: Suspended")
            Zaldero.Type("cls")
            Zaldero.WaitFor("Zaldero V.0.5.1 ALPHA")
            ' data/temp holds no compressed file here.
            Zaldero.Type("exit")
            Assert.True(Zaldero.Program.WaitForExit(20000))
            Assert.Equal(0, Zaldero.Program.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub RefusesBannedAddressesAfterReloadCfg()
        Using Zaldero As New Server
            Zaldero.Write("data/conf/banned.cfg", "127.0.0.1" & vbCrLf)
            Zaldero.Type("reload_cfg")
            Zaldero.WaitFor("Reloaded")
            Dim Banned As String = Zaldero.Request("/")
            Assert.StartsWith("HTTP/1.0 403 Unauthorized", Banned)
            Assert.EndsWith(Zaldero.Read("data/e_page/403.e_page"), Banned)
            Zaldero.Write("data/conf/banned.cfg", "")
            Zaldero.Type("reload_cfg")
            Zaldero.WaitFor("Reloaded")
            Assert.StartsWith("HTTP/1.0 200 OK", Zaldero.Request("/"))
        End Using
    End Sub

    <Fact>
    Public Sub DeflatesHtmlAndExitDeletesTheTempFile()
        Using Zaldero As New Server
            Zaldero.Edit("data/conf/httpd.cfg", "compression=False", "compression=True")
            Zaldero.Type("reload_cfg")
            Zaldero.WaitFor("Reloaded")
            Dim Text As String = Zaldero.Request("/", Headers:="Accept-Encoding: gzip, deflate" & vbCrLf)
            Assert.Contains("Content-Encoding: deflate", Text)
            Dim Body As New MemoryStream(Server.Latin1.GetBytes(Text.Substring(Text.IndexOf(vbCrLf & vbCrLf) + 4)))
            Using Inflated As New StreamReader(New DeflateStream(Body, CompressionMode.Decompress))
                Assert.Equal(Zaldero.Read("htdocs/index.html") & "     ", Inflated.ReadToEnd())
            End Using
            Assert.NotEmpty(Directory.GetFiles(Path.Combine(Zaldero.Folder, "data/temp"), "compressed*.out"))
            Zaldero.Type("exit")
            Assert.True(Zaldero.Program.WaitForExit(20000))
            Assert.Empty(Directory.GetFiles(Path.Combine(Zaldero.Folder, "data/temp"), "compressed*.out"))
        End Using
    End Sub
End Class
