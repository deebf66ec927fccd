Imports System.Net
Imports Xunit

''' <summary>
''' Requests each dev OAuth page through Site and checks only what it renders or sends.
''' </summary>
Public Class DevOAuthPagesTests

    <Fact>
    Public Sub LandingRendersItsEmptyForm()
        Dim response = Site.Get("/dev/oAuthCalranex/oAuthLanding.aspx")
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Contains("id=""form1""", Site.Body(response))
    End Sub

    <Fact>
    Public Sub OAuthRequestToTheUnreachableProviderEndsInTheWebException()
        ' The page is expected to fail with status 500 and show System.Net.WebException in the
        ' body. The test therefore depends on the provider endpoint not answering from where the
        ' tests run.
        Dim response = Site.Get("/dev/oAuthCalranex/oAuthCalranex.aspx")
        Assert.Equal(HttpStatusCode.InternalServerError, response.StatusCode)
        Assert.Contains("System.Net.WebException", Site.Body(response))
    End Sub

    <Fact>
    Public Sub CallbackRendersItsEmptyForm()
        Dim response = Site.Get("/dev/oAuthCalranex/oAuthCalranexCallback.aspx")
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Contains("id=""form1""", Site.Body(response))
    End Sub

    <Fact>
    Public Sub ConfigIsSentAsTheDownloadConfigXml()
        ' The page reads this Windows path, and Site.HostPath gives the file's place on the
        ' machine running the tests. The content carries a fresh GUID, so the byte-for-byte
        ' comparison cannot pass on a file left by an earlier run.
        Dim file = Site.HostPath("C:\NinjaAutoprovAppData\php_prov_db\config.xml")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(file))
        Dim content = Text.Encoding.UTF8.GetBytes("<config><id>" & Guid.NewGuid.ToString & "</id></config>")
        IO.File.WriteAllBytes(file, content)

        Dim response = Site.Get("/dev/oAuthCalranex/oAuthCalranexConfig.aspx")
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Equal(content, response.Content.ReadAsByteArrayAsync().Result)
        ' The bytes must come back unchanged, with a Content-Disposition of attachment and the
        ' name config.xml.
        Assert.Equal("attachment; filename=config.xml", String.Join(",", response.Content.Headers.GetValues("Content-Disposition")))
    End Sub

End Class
