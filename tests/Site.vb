Imports System.Net.Http

''' <summary>The started site (./run test starts it): its URL, its folders and its database.</summary>
Public Module Site
    Public ReadOnly Url As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080")
    Public ReadOnly RunDir As String = Environment.GetEnvironmentVariable("RUN_DIR")
    Public ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False}) With {.Timeout = TimeSpan.FromSeconds(120)}

    Public Function [Get](path As String) As HttpResponseMessage
        Return Client.GetAsync(Url & path).Result
    End Function

    Public Function Body(response As HttpResponseMessage) As String
        Return response.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Where a Windows path the code names (C:\...) lies for the host: below its working folder.</summary>
    Public Function HostPath(windowsPath As String) As String
        Return IO.Path.Combine(RunDir, "data", windowsPath.Replace("\", "/"))
    End Function
End Module
