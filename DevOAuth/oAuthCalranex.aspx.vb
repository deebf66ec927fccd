Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Net.Http

Public Class dev_oAuthCalranex_oAuthCalranex
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' The POST is sent in Init on every request, including postbacks. Any WebException it throws
    ''' surfaces as an unhandled page error.
    ''' </summary>
    Private Sub dev_oAuthCalranex_oAuthCalranex_Init(sender As Object, e As EventArgs) Handles Me.Init
        oAuthRequest()
    End Sub


    Private Sub GetoAuthCode()

        ' Parameters of the authorization request:
        ' - client_id - The Client ID you get when you register your application
        ' - redirect_uri - The URI to redirect to after the user authenticates
        ' - response_type - The OAuth2 response type. This needs to be set to code for the authorization flow.

        Dim authTokenURI As String = "https://accounts.placetel.de/oauth/authorize?client_id={0}&redirect_uri={1}&response_type=code&scope=read"
        authTokenURI = String.Format(authTokenURI, "YOUR_CLIENT_ID", HttpUtility.UrlEncode("http://localhost:9292/oauth/callback"))
        ' Response.Redirect with a single argument ends the response, so no later code in this
        ' request runs.
        Response.Redirect(authTokenURI)
    End Sub


    Private Sub oAuthRequest()
        Dim SESSION_ID As String = HelpersObnorelPublic.Common.NewGUID(16)
        ' SecurityProtocol is a shared setting. Limiting it to TLS 1.1 and 1.2 here affects every
        ' later outgoing request in the application domain.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

        Dim apiRequest As WebRequest = WebRequest.Create("https://accounts.placetel.de")

        apiRequest.Method = "POST"
        apiRequest.ContentType = "application/json"
        apiRequest.Headers.Add("authorization", "Bearer YOUR_ACCESS_TOKEN")

        ' Doubled braces in the format string produce literal braces, so the result is
        ' {"SESSION_ID":"<id>"}.
        Dim postData As String = String.Format("{{""SESSION_ID"":""{0}""}}", SESSION_ID)

        apiRequest.ContentLength = postData.Length
        Dim sendData As New UTF8Encoding
        Dim encoded() As Byte = sendData.GetBytes(postData)

        Using oStream As Stream = apiRequest.GetRequestStream()
            oStream.Write(encoded, 0, postData.Length)
        End Using

        Dim apiResponse As WebResponse = apiRequest.GetResponse
        Dim returnValue As String = ""
        Using responseStream As Stream = apiResponse.GetResponseStream()
            Using responseReader As StreamReader = New StreamReader(responseStream, System.Text.Encoding.UTF8)
                returnValue = responseReader.ReadToEnd
            End Using
        End Using

    End Sub
End Class
