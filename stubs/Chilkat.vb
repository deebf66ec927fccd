' STAND-IN for the commercial Chilkat library (Global, OAuth2), which NuGet does not serve.
' Only the members the dev OAuth page calls; nothing is unlocked and no browser flow starts.
Namespace Chilkat

    Public Class [Global]
        Public Property LastErrorText As String = ""

        Public Function UnlockBundle(unlockCode As String) As Boolean
            LastErrorText = "Chilkat stand-in: no bundle to unlock"
            Return False
        End Function
    End Class

    Public Class OAuth2
        Public Property AuthorizationEndpoint As String
        Public Property ClientId As String
        Public Property ClientSecret As String
        Public Property Scope As String

        ''' <summary>Returns the URL a browser would open to start the authorization code grant: the endpoint with its own query.</summary>
        Public Function StartAuth() As String
            Return String.Format("{0}?client_id={1}&response_type=code&scope={2}", AuthorizationEndpoint, Uri.EscapeDataString(ClientId), Uri.EscapeDataString(Scope))
        End Function
    End Class

End Namespace
