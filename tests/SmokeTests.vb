Imports Xunit

Public Class SmokeTests
    <Fact>
    Public Sub BothApplicationsAnswerThroughNginx()
        Dim b As New Browser
        b.Get("/WebSuite/")
        Assert.NotEqual(502, b.Status)
        b.Get("/BQOWSWebService/")
        Assert.NotEqual(502, b.Status)
    End Sub
End Class
