Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Net
Imports System.Net.Http


Public Class dev_oAuthCalranex_oAuthLanding
    Inherits System.Web.UI.Page

    Const g_clientID As String = "YOUR_CLIENT_ID"
    Const g_secret As String = "YOUR_CLIENT_SECRET"
    Const g_callBackURL As String = "http://localhost:9292/oauth/callback"

    ''' <summary>
    ''' Startup runs in Init, before the page's Load stage, on every request, including postbacks.
    ''' </summary>
    Private Sub dev_oAuthCalranex_oAuthLanding_Init(sender As Object, e As EventArgs) Handles Me.Init
        Startup()
    End Sub


    Private Sub Startup()

        ' Parameters of the authorization request:
        ' - client_id - The Client ID you get when you register your application
        ' - redirect_uri - The URI to redirect to after the user authenticates
        ' - response_type - The OAuth2 response type. This needs to be set to code for the authorization flow.
        Dim authTokenURI As String = "https://accounts.placetel.de/oauth/authorize?client_id={0}&redirect_uri={1}&response_type=code&scope=read"
        authTokenURI = String.Format(authTokenURI, g_clientID, HttpUtility.UrlEncode(g_callBackURL))

        'client_id / Application ID (die GUID welche dir angezeigt wird, wenn du eine Integration anlegen willst)
        'redirect_uri / Callback URL, welche du beim Anlegen einer Integration als Callback angibst.

        'Response type / Bei der Direktkonnektors Variante immer code eingeben
        'scope /Nur für jene Kunden relevant, die bereits auf die neue, kommende REST-API umgestellt haben. Die alte API hat nur "read". Die neue unterstützt mehrere Permissions.
    End Sub
End Class
