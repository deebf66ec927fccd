Namespace HelpersAutoprov

    Public Class Software

        ''' <summary>
        ''' The license wizard entries of a license file. The wizard is on when the scheme has it on;
        ''' its config then is "url=...;unregisterurl=...;noicon=0|1;httponly=0|1". The URLs are the
        ''' scheme's license page and unregister handler on autoprovURL (ending with "/"), or, when
        ''' forced, the forceLicenseURLsList as it is. Off, the config is "".
        ''' </summary>
        Public Shared Sub SetLicenseWizardValues(ByRef licensing2Enabled As Boolean, ByRef licensing2Config As String, noIcon As Boolean, autoprovURL As String, schemeGUID As String, licensing2scheme As Boolean, onlyHttpRequests As Boolean, forceLicenseURLs As Boolean, forceLicenseURLsList As String)
            licensing2Enabled = licensing2scheme
            If Not licensing2Enabled Then
                licensing2Config = ""
                Exit Sub
            End If

            Dim urls As String
            If forceLicenseURLs AndAlso Not String.IsNullOrEmpty(forceLicenseURLsList) Then
                urls = forceLicenseURLsList
            Else
                urls = String.Format("url={0}licensing/calranex-v3-mia/license.aspx?id={1};unregisterurl={0}licensing/handlers/license_unregister_phone.ashx?id={1}", autoprovURL, schemeGUID)
            End If
            licensing2Config = String.Format("{0};noicon={1};httponly={2}", urls, If(noIcon, 1, 0), If(onlyHttpRequests, 1, 0))
        End Sub

    End Class

End Namespace
