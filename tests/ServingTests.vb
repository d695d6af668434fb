''' <summary>
''' Requests to one running server whose configuration the tests leave as shipped.
''' </summary>
Public Class ServingTests
    Implements IClassFixture(Of Server)
    Private ReadOnly Zaldero As Server

    Public Sub New(ByVal Zaldero As Server)
        Me.Zaldero = Zaldero
    End Sub

    Private Function Shipped(ByVal Name As String) As String
        Return File.ReadAllText(Path.Combine(Zaldero.Folder, Name))
    End Function

    <Fact>
    Public Sub ServesTheIndexPageAndThe404Page()
        Dim Index As String = Zaldero.Request("/")
        Assert.StartsWith("HTTP/1.0 200 OK", Index)
        Assert.Contains("Content-Type: text/html", Index)
        Assert.EndsWith(vbCrLf & vbCrLf & Shipped("htdocs/index.html"), Index)
        Dim Missing As String = Zaldero.Request("/nothing-here.html")
        Assert.StartsWith("HTTP/1.0 404 Not Found", Missing)
        Assert.EndsWith(vbCrLf & vbCrLf & Shipped("data/e_page/404.e_page"), Missing)
    End Sub

    <Fact>
    Public Sub AnswersTwoRequestsForOneFileSentTogether()
        Dim First = Zaldero.Send("/")
        Dim Second = Zaldero.Send("/")
        Assert.EndsWith(Shipped("htdocs/index.html"), Server.Answer(First))
        Assert.EndsWith(Shipped("htdocs/index.html"), Server.Answer(Second))
    End Sub
End Class
