Imports System.Net.Http
Imports MySqlConnector

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The started site (./run test starts it): its URL, its folders, its licence and its database.</summary>
Public Module Site
    Public ReadOnly Url As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080")
    Public ReadOnly RunDir As String = Environment.GetEnvironmentVariable("RUN_DIR")
    Public ReadOnly SiteDir As String = Environment.GetEnvironmentVariable("SITE_DIR")
    Public ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .UseCookies = False}) With {.Timeout = TimeSpan.FromSeconds(120)}

    Public Function [Get](path As String) As HttpResponseMessage
        Return Client.GetAsync(Url & path).Result
    End Function

    Public Function Post(path As String, form As Dictionary(Of String, String)) As HttpResponseMessage
        Return Client.PostAsync(Url & path, New FormUrlEncodedContent(form)).Result
    End Function

    Public Function Body(response As HttpResponseMessage) As String
        Return response.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Where a Windows path the code names (C:\...) lies for the host: below its working folder.</summary>
    Public Function HostPath(windowsPath As String) As String
        Return IO.Path.Combine(RunDir, "data", windowsPath.Replace("\", "/"))
    End Function

    ''' <summary>
    ''' Writes the shipped sample licence, changed by the test, into the started site and restarts the
    ''' application so that it is read; Nothing writes the sample back as it ships.
    ''' </summary>
    Public Sub UseLicense(change As Action(Of XElement))
        Dim sample = XDocument.Load(IO.Path.Combine(SiteDir, "..", "..", "site", "App_Data", "license.xml"))
        If change IsNot Nothing Then change(sample.Root)
        sample.Save(IO.Path.Combine(SiteDir, "App_Data", "license.xml"))
        RestartApplication()
    End Sub

    ''' <summary>Touches web.config and waits until the new application serves a static file three times in a row.</summary>
    Public Sub RestartApplication()
        IO.File.SetLastWriteTimeUtc(IO.Path.Combine(SiteDir, "web.config"), DateTime.UtcNow)
        Threading.Thread.Sleep(3000)
        Dim answered = 0
        For i = 1 To 240
            Try
                answered = If(Site.Get("/js/jquery.ak.js").IsSuccessStatusCode, answered + 1, 0)
            Catch
                answered = 0
            End Try
            If answered = 3 Then Exit For
            Threading.Thread.Sleep(500)
        Next
    End Sub

    Public Function Db() As MySqlConnection
        Dim connection As New MySqlConnection($"Server=127.0.0.1;Port={If(Environment.GetEnvironmentVariable("DB_PORT"), "3307")};Database=security;User ID=root;AllowUserVariables=true")
        connection.Open()
        Return connection
    End Function

    ''' <summary>Runs SQL with @p0, @p1 ... taken from values; answers the first column of the first row.</summary>
    Public Function Sql(text As String, ParamArray values As Object()) As Object
        Using connection = Db(), command = New MySqlCommand(text, connection)
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return command.ExecuteScalar()
        End Using
    End Function
End Module
