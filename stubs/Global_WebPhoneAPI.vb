' STAND-IN for the web phone API (webphoneapi.aspx) of the larger provisioning server, which
' Global.BeginRequest only routes to. It answers plainly with "OK".
Namespace Global_WebPhoneAPI

    Public Class Handler
        Public Shared Sub HandleRequest()
            HelpersObnorelPublic.HTTP.ResponseString("OK")
        End Sub
    End Class

End Namespace
