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
End Class
