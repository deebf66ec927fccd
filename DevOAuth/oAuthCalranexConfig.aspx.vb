Imports HelpersObnorelPublic

Public Class dev_oAuthCalranex_oAuthCalranexConfig
    Inherits System.Web.UI.Page

    Private Sub dev_oAuthCalranex_oAuthCalranexConfig_Init(sender As Object, e As EventArgs) Handles Me.Init

        Dim path As String = "C:\NinjaAutoprovAppData\php_prov_db\config.xml"
        Dim tmp As String = String.Empty

        Dim config As Byte() = HelpersObnorelPublic.InOut.FileToByteArray(tmp, path)
        HelpersObnorelPublic.HTTP.ResponseBYTE(config, "config.xml", HTTP.ResponseType.Download, System.Text.Encoding.UTF8)

    End Sub
End Class
