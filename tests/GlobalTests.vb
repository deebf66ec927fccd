Imports System.Net
Imports Xunit

Public Class GlobalTests

    <Fact>
    Public Sub PingAnswersTheEmptyPage()
        Dim response = Site.Get("/ping.aspx")
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Equal("<!DOCTYPE html><html xmlns=""http://www.w3.org/1999/xhtml""><body></body></html>", Site.Body(response))
    End Sub

End Class
