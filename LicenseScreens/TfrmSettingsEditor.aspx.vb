' Renders a license status page for one phone, read from the request's URL parameters. Init loads
' the shared license object, parses the request, registers scripts and styles, loads localized
' countdown labels and then works out the license. The license step searches candidate keys,
' prefers a usable non-test key over a test key, and may register the phone against the chosen
' key. It then fills the status, trial and phone-ID elements, and adds a countdown script for
' trials. All steps share one per-request PageSettings instance.
Imports AutoprovLibs
Imports AutoprovLibs.v2
Imports AutoprovLibs.v2016
Imports AutoprovLibs.v2017
Imports HelpersAutoprov
Imports HelpersAutoprov.DB
Imports HelpersLicenseForm
Imports HelpersObnorelPublic
Imports System.Resources

Public Class licensing_calranex_v3_mia_license_TfrmSettingsEditor
    Inherits System.Web.UI.Page

    Protected WithEvents hid_SoftphoneSession As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents preloader_text As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents git_section_preloader As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents span_check As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_check_wrapper As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents git_check As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_licenseStatus As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_licenseIsTrial As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_trialCountdown As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_trialCountdown_wrapper As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_LICID As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents div_licInfo As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Localized countdown unit labels, filled by LoadLabels and later inserted into the countdown
    ''' script, so LoadLabels must run before LoadLicense.
    ''' </summary>
    Private pt_countdown_days As String
    Private pt_countdown_hours As String
    Private pt_countdown_minutes As String
    Private pt_countdown_seconds As String

    Private pt_handlerError As String

    ''' <summary>
    ''' Application-wide license object, passed to the key lookup in LoadLicense.
    ''' </summary>
    Private pXLicense As ServerLicense.Lic
    Private pRM As ResourceManager
    Private pRequest As RequestUrlParams
    ''' <summary>
    ''' Per-request decision state: the key in use, trial and demo flags, and the state of each key
    ''' kind.
    ''' </summary>
    Private pPageSettings As New PageSettings()

    Private Sub licensing_calranex_v3_mia_license_TfrmSettingsEditor_Init(sender As Object, e As EventArgs) Handles Me.Init
        Try
            ' CType throws only when the application variable holds another type; in that case the
            ' handler logs and exits before any parsing, script registration or license output.
            pXLicense = CType(Application("AppVarName_License"), ServerLicense.Lic)
        Catch ex As Exception
            HelpersAutoprov.Log.WriteLog("license.aspx", "LIC = NOTHING" & ex.Message)
            Exit Sub
        End Try

        pRequest = New RequestUrlParams(Page.Request, 1033)
        ' The hidden field gets the session ID encrypted with the session ID itself as key, so
        ' client script can read it back.
        hid_SoftphoneSession.Value = HelpersNinjaTools.EncryptString(pRequest.SessionID, pRequest.SessionID)

        Response.Headers.Add("melvarex_provisioning", "valid")

        ' Trial days never drop below 7: a scheme value of 3 gives 7, a value of 14 stays 14.
        pPageSettings.TrialDays = Math.Max(pRequest.scheme.trialDays, 7)

        ' Order matters: the labels must exist before LoadLicense builds the countdown script, and
        ' LoadLicense needs pRequest and TrialDays from the lines above.
        LoadHTML()
        LoadLabels()
        LoadLicense()

        LoadJS()
    End Sub

    Private Sub LoadHTML()
        Scripts.RegisterFileHeader(Page, "~/js/jquery.js", True)
        Scripts.RegisterFileHeader(Page, "~/js/jquery.ak.js", True)
        Scripts.RegisterFileHeader(Page, "~/licensing/calranex-v3-mia/assets/bootstrap/bootstrap.min.js", True)
        Scripts.RegisterFileHeader(Page, "~/js/qwebchannel.js", True)
        Scripts.RegisterFileHeader(Page, "~/js/jquery.ak_countdown_1_2.js", True)
        Scripts.RegisterFileHeader(Page, "~/js/jquery.clipboard.js", True)

        Styles.RegisterStyleFile(Page, "~/licensing/calranex-v3-mia/assets/bootstrap/bootstrap.min.css", True)
        Styles.RegisterStyleFile(Page, "~/licensing/calranex-v3-mia/assets/font-awesome/font-awesome-all.css", True)
        Styles.RegisterStyleFile(Page, "~/licensing/calranex-v3-mia/assets/styles.css", True)
    End Sub

    Private Sub LoadJS()
        Dim sbJS As New Text.StringBuilder

        sbJS.AppendLine("$(function(){")
        ' AppendFormat adds no newline, and the doubled brace is the format escape for a literal
        ' brace in the generated script.
        sbJS.AppendFormat("   $('#{0}').click(function(e){{", "lnk_copy")
        sbJS.AppendLine("         let $cu = $(this).attr('data-cu');")
        sbJS.AppendLine("         let $lkey = $(this).attr('data-lkey');")
        sbJS.AppendLine("         let $tmp_input = $('<input>');")
        sbJS.AppendLine("         $('body').append($tmp_input);")
        ' The copied text is the customer number and the license key joined by a semicolon, read
        ' from the span's data attributes. That span exists only when a key is in use.
        sbJS.AppendLine("         $tmp_input.val($cu + ';' + $lkey).select();")
        sbJS.AppendLine("         document.execCommand('copy');")
        sbJS.AppendLine("         $tmp_input.remove();")
        sbJS.AppendLine("     });")
        sbJS.AppendLine("});")

        Me.Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "js_licensing_license", sbJS.ToString, True)
    End Sub

    Private Sub LoadLabels()
        pRM = Helpers.Resources.GetResourceManager(1033, pRequest.LangCode, "")
        Helpers.Resources.SetString(pRM, False, True, "pt_handlerError", pt_handlerError)
        Helpers.Resources.SetString(pRM, False, False, "pt_countdown_days", pt_countdown_days)
        Helpers.Resources.SetString(pRM, False, False, "pt_countdown_hours", pt_countdown_hours)
        Helpers.Resources.SetString(pRM, False, False, "pt_countdown_minutes", pt_countdown_minutes)
        Helpers.Resources.SetString(pRM, False, False, "pt_countdown_seconds", pt_countdown_seconds)
    End Sub

    Private Sub LoadLicense()
        ' Default phone-ID text; it is replaced further down by a version with the copy span when
        ' a key is chosen.
        div_LICID.InnerHtml = String.Format("Phone-ID: {0}", System.Web.HttpUtility.HtmlEncode(pRequest.LicID))

        Dim t_ninja_keys_licenses As String
        Dim t_ninja_keys_license_codes As String
        Dim t_ninja_keys_license_codes_phoneids As String
        t_ninja_keys_licenses = DB.GetTableName(AutoprovConsts.dbTables.tbl_ninja_keys)
        t_ninja_keys_license_codes = DB.GetTableName(AutoprovConsts.dbTables.tbl_ninja_keys_license_codes)
        t_ninja_keys_license_codes_phoneids = DB.GetTableName(AutoprovConsts.dbTables.tbl_ninja_keys_license_codes_phoneids)

        Dim v1_KeysLicense As New v1.KeysLicense(pPageSettings.TrialDays, "3800400887653800", t_ninja_keys_licenses, t_ninja_keys_license_codes, t_ninja_keys_license_codes_phoneids)

        Dim v1_Autoprovisioning As New v1.KeysLicense.Autoprovisioning
        Dim foundLicCodes As List(Of v1.KeysLicense.Autoprovisioning.JugglerKey) = v1_Autoprovisioning.GetPossibleLicenseKeys(pRequest.SchemeGUID, pRequest.LicID, pRequest.PreviousLicID, pRequest.LicenseKey, pRequest.CuNr, pXLicense)

        ' Find returns the first matching entry, so if several non-deleted, non-test keys exist
        ' only the first is evaluated.
        Dim fndREALLicense As v1.KeysLicense.Autoprovisioning.JugglerKey = foundLicCodes.Find(Function(x) x.Deleted = False And x.IsTestKey = False)
        If fndREALLicense IsNot Nothing Then
            With pPageSettings.REALLicenseKeyState
                .IsActive = fndREALLicense.IsActive
                ' A ValidUntil year of 1899 or earlier never counts as expired. A key with such a
                ' date stays usable for as long as it is active.
                .IsExpired = (fndREALLicense.ValidUntil.Year > 1899 And fndREALLicense.ValidUntil < Now)
                ' When the phone ID is not among the key's phone IDs, phoneIdGUID stays empty and
                ' IsRegistered stays False.
                Dim foundPhoneID As v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID = fndREALLicense.PhoneIDs.Find(Function(x) x.PhoneId = pRequest.LicID)
                If foundPhoneID IsNot Nothing Then
                    .phoneIdGUID = foundPhoneID.GUID
                    .IsRegistered = (foundPhoneID.PhoneStatus = AutoprovConsts.dbPhoneState.Active)
                End If
            End With
        End If

        Dim fndTRIALLicense As v1.KeysLicense.Autoprovisioning.JugglerKey = foundLicCodes.Find(Function(x) x.Deleted = False And x.IsTestKey = True)
        If fndTRIALLicense IsNot Nothing Then
            With pPageSettings.TRIALLicenseKeyState
                .IsActive = fndTRIALLicense.IsActive
                .IsExpired = (fndTRIALLicense.ValidUntil.Year > 1899 And fndTRIALLicense.ValidUntil < Now)
                .IsRegistered = (fndTRIALLicense.PhoneIDs.Find(Function(x) x.PhoneId = pRequest.LicID And x.PhoneStatus = AutoprovConsts.dbPhoneState.Active) IsNot Nothing)

                Dim foundPhoneID As v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID = fndTRIALLicense.PhoneIDs.Find(Function(x) x.PhoneId = pRequest.LicID)
                If foundPhoneID IsNot Nothing Then
                    .phoneIdGUID = foundPhoneID.GUID
                    .IsRegistered = (foundPhoneID.PhoneStatus = AutoprovConsts.dbPhoneState.Active)
                End If
            End With
        End If


        ' Customer numbers starting with "basic_" skip the real key entirely. LicenseKeyInUse then
        ' stays Nothing, so the trial branch below can still select a test key.
        If Common.StringStartsWith(pRequest.CuNr, "basic_") Then
            'do nothing here
        ElseIf pPageSettings.REALLicenseKeyState.IsActive And pPageSettings.REALLicenseKeyState.IsExpired = False Then
            'BASIC licensekey exists, is active and is not expired
            If Not pPageSettings.REALLicenseKeyState.IsRegistered Then
                ' Registration is tried only for an unregistered phone, and its result is stored.
                ' The key becomes the one in use even if registration returns False.
                pPageSettings.REALLicenseKeyState.IsRegistered = v2017.Queries.PhoneLicensing.RegisterPhone(pPageSettings.REALLicenseKeyState.phoneIdGUID, fndREALLicense.LicenseKey, pRequest.LicID, True)
            End If

            pPageSettings.LicenseKeyInUse = fndREALLicense
            pPageSettings.IsTrial = False
        End If

        ' The trial key is considered only when no real key was chosen, so a usable real key
        ' always wins over a trial key.
        If pPageSettings.LicenseKeyInUse Is Nothing Then
            If pPageSettings.TRIALLicenseKeyState.IsActive And pPageSettings.TRIALLicenseKeyState.IsExpired = False Then
                'TRIAL licensekey exists, is active and is not expired
                If Not pPageSettings.TRIALLicenseKeyState.IsRegistered Then
                    pPageSettings.TRIALLicenseKeyState.IsRegistered = v2017.Queries.PhoneLicensing.RegisterPhone(pPageSettings.TRIALLicenseKeyState.phoneIdGUID, fndTRIALLicense.LicenseKey, pRequest.LicID, True)
                End If

                pPageSettings.LicenseKeyInUse = fndTRIALLicense
                pPageSettings.IsTrial = True
            End If
        End If


        ' With neither key usable, the page falls back to demo mode: it shows the basic label and
        ' hides the trial elements.
        If pPageSettings.LicenseKeyInUse Is Nothing Then
            pPageSettings.IsDemo = True

            div_licInfo.InnerHtml = "BASIC-Version"

            div_licenseStatus.InnerHtml = "BASIC-Version"
            HTML.AddCssClass(div_licenseStatus, "red nok")

            div_licenseIsTrial.Visible = False

            div_trialCountdown_wrapper.Visible = False
        Else
            div_licenseStatus.InnerHtml = "Eldatro Softphone Plus"
            HTML.AddCssClass(div_licenseStatus, "blue ok")

            ' The "o" of "Phone" is wrapped in the lnk_copy span, whose encoded data attributes
            ' feed the copy handler from LoadJS.
            div_LICID.InnerHtml = String.Format("Ph<span id=""lnk_copy"" data-cu=""{0}"" data-lkey=""{1}"">o</span>ne-ID: {2}", System.Web.HttpUtility.HtmlEncode(pPageSettings.LicenseKeyInUse.CustomerNumber), System.Web.HttpUtility.HtmlEncode(pPageSettings.LicenseKeyInUse.LicenseKey), System.Web.HttpUtility.HtmlEncode(pRequest.LicID))

            If pPageSettings.IsTrial Then
                div_licenseIsTrial.InnerHtml = "TRIAL-Modus"

                Dim cd_class As String = String.Empty
                Dim cd_linewidth As Integer = 0

                cd_class = "div_ak_countdown div_ak_countdown_S"
                cd_linewidth = 35

                Dim sbJS_countdown As New Text.StringBuilder()
                sbJS_countdown.AppendLine("$(function(){")
                ' Arguments are the countdown container's client ID, its CSS classes, the line
                ' width of 35 and the four localized unit labels.
                sbJS_countdown.AppendFormat("_fn_ak_countdown.init($('#{0}'), '{1}', {2}, '{3}', '{4}', '{5}', '{6}');", div_trialCountdown.ClientID, cd_class, cd_linewidth, pt_countdown_days, pt_countdown_hours, pt_countdown_minutes, pt_countdown_seconds)
                ' ValidUntil is written as comma-separated numbers in year, month, day, hour,
                ' minute, second order, so it lands as six numeric arguments to set_date.
                sbJS_countdown.AppendFormat("_fn_ak_countdown.set_date({0:yyyy, MM, dd, HH, mm, ss});", pPageSettings.LicenseKeyInUse.ValidUntil)

                sbJS_countdown.AppendLine("_fn_ak_countdown.start();")
                sbJS_countdown.AppendLine("});")

                ' Registered under its own key, so it does not replace the copy-handler block
                ' added in LoadJS.
                Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "js_licensing_trial_countdown", sbJS_countdown.ToString, True)

            Else
                div_licenseIsTrial.Visible = False
                div_trialCountdown_wrapper.Visible = False
            End If
        End If
    End Sub

    Public Class PageSettings
        ''' <summary>
        ''' Derived state for one key kind; the defaults describe a key that was not found.
        ''' </summary>
        Public Class LicenseState
            Public IsActive As Boolean = False
            ''' <summary>
            ''' IsExpired starts True, so a state whose key was never found can never pass the
            ''' active-and-not-expired test.
            ''' </summary>
            Public IsExpired As Boolean = True
            Public IsRegistered As Boolean = False
            Public phoneIdGUID As String = String.Empty
        End Class

        ''' <summary>
        ''' Nothing until LoadLicense picks a real or trial key; afterwards it is the key used to
        ''' render the page.
        ''' </summary>
        Public LicenseKeyInUse As v1.KeysLicense.Autoprovisioning.JugglerKey = Nothing
        Public IsDemo As Boolean = False
        Public IsTrial As Boolean = False
        Public REALLicenseKeyState As New LicenseState
        Public TRIALLicenseKeyState As New LicenseState
        Public TrialDays As Integer
    End Class
End Class
