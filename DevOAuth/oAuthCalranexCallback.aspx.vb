' Handles the callback side of the OAuth exchange. The Init handler only sets the process-wide TLS
' protocols, which ServicePointManager applies to later outgoing requests in the application
' domain. GetFromAPI sends a GET with the given bearer token to the provisionings endpoint, reads
' the body as UTF-8 and writes the HTML-encoded code query value followed by the response text to
' the page. The Chilkat method builds the authorize URL, unlocks the library and starts the
' authorization-code flow with the client constants.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Net.Http

Public Class dev_oAuthCalranex_oAuthCalranexCallback
    Inherits System.Web.UI.Page

    Const g_clientID As String = "YOUR_CLIENT_ID"
    Const g_secret As String = "YOUR_CLIENT_SECRET"
    Const g_callBackURL As String = "http://localhost:9292/oauth/callback"

    Private Sub dev_oAuthCalranex_oAuthCalranexCallback_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Or combines the flags, so connections may negotiate either TLS 1.1 or TLS 1.2 but
        ' nothing older.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
    End Sub


    Private Sub GetFromAPI(token As String)
        ' Nothing when the query has no code parameter; String.Format then prints it as an empty
        ' value.
        Dim authenticationCode As String = Request.QueryString("code")

        ' Request the provisionings with the access token
        Dim requestURI As String = "https://api.placetel.de/v2/provisionings"
        Dim apiRequest As WebRequest = WebRequest.Create(requestURI)
        apiRequest.Method = "GET"
        apiRequest.ContentType = "multipart/form-data"

        apiRequest.Headers.Add("authorization", "Bearer " & token)

        ' GetResponse throws a WebException on an error status, so the writes below run only after
        ' a successful call.
        Dim apiResponse As WebResponse = apiRequest.GetResponse()

        Dim responseText As String = ""
        Using responseStream As Stream = apiResponse.GetResponseStream()
            Using reader As StreamReader = New StreamReader(responseStream, System.Text.Encoding.UTF8)
                responseText = reader.ReadToEnd
            End Using
        End Using

        Response.Write(String.Format("code: {0}", HttpUtility.HtmlEncode(authenticationCode)))
        Response.Write("<br><br>")
        Response.Write(String.Format("response:<br>{0}", responseText))

    End Sub

    Function RequestToken() As String

        Dim client = New HttpClient()
        Dim tokenResponse = client.GetAsync("").Result
    End Function


    Private Sub oAuthWithChilkat___NoUnlockKeyAvailable___()
        '1) get the Landing Uri
        Dim landingUri As String = "https://accounts.placetel.de/oauth/authorize?client_id={0}&redirect_uri={1}&response_type=code&scope=read"
        ' UrlEncode escapes the colon and slashes of the callback URL so that it travels as one
        ' query value.
        landingUri = String.Format(landingUri, g_clientID, HttpUtility.UrlEncode(g_callBackURL))
        '
        '2) Unlock Global Code
        Dim oGlobal As New Chilkat.[Global]
        Dim success As Boolean = oGlobal.UnlockBundle("YOUR_CHILKAT_UNLOCK_CODE")
        '
        '3) Start Process
        Dim chilkatOauth2 As New Chilkat.OAuth2
        Dim authenticationString As String

        With chilkatOauth2
            ' The endpoint is the authorize URL without its query: the library appends client_id,
            ' redirect_uri and scope itself.
            .AuthorizationEndpoint = New Uri(landingUri).GetLeftPart(UriPartial.Path)
            ' The client ID and secret come from the page constants, the same ones used to build
            ' landingUri.
            .ClientId = g_clientID
            .ClientSecret = g_secret
            .Scope = "read"
        End With

        ' Begin the Authorization Code Grant flow
        authenticationString = chilkatOauth2.StartAuth()

    End Sub

End Class
