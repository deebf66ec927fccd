' On page init, parses the request's URL parameters, logs their non-empty string values when
' global logging is on, then redirects to the splash or settings-editor page chosen by the
' requested window, passing on the same query string.
Imports System.Reflection
Imports ObnorelPublic.Consts
Imports System.Text

Imports HelpersAutoprov
Imports HelpersLicenseForm


Partial Class licensing_calranex_v3_mia_license
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

#Region "CODE INIT"
    Private Sub licensing_calranex_v3_mia_license_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        Dim requestParams As HelpersLicenseForm.RequestUrlParams
        Dim ReqUrlQuery As String

        ' Url.Query includes the leading question mark, so appending it forwards the original
        ' parameters as they are.
        ReqUrlQuery = Request.Url.Query
        requestParams = New HelpersLicenseForm.RequestUrlParams(Page.Request, 1033)

        If Consts.g_GLOBAL_LOG Then
            Dim sbl As New StringBuilder
            For Each pi As PropertyInfo In GetType(HelpersLicenseForm.RequestUrlParams).GetProperties.ToList
                Dim value As Object = pi.GetValue(requestParams)
                If TypeOf value Is String AndAlso (Not String.IsNullOrEmpty(value)) Then
                    ' A 500-character value becomes its first 299 characters followed by eight
                    ' dots.
                    If value.Length > 300 Then value = value.Substring(0, 299) & "........"
                    sbl.AppendFormat("{0}: {1}", pi.Name, value)
                    sbl.AppendLine()
                End If
            Next
            ' The collected text reaches Log.Global as the message of a new, unthrown exception.
            Dim Ex_GLOBAL_LOG As New Exception(sbl.ToString)
            Log.Global(Ex_GLOBAL_LOG, "INIT license.aspx")
        End If

        ' Any other window value leaves the request on this page.
        If requestParams.Window = ParentWindow.AADC_IPPHONE_CONFIGURE Then
            Response.Redirect("license_TfrmLicenseSplash.aspx" & ReqUrlQuery)
        ElseIf requestParams.Window = ParentWindow.AADC_SETTINGS Then
            Response.Redirect("license_TfrmSettingsEditor.aspx" & ReqUrlQuery)
        End If
    End Sub
#End Region 'CODE INIT

End Class
