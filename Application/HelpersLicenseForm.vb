' Builds and checks the parameters of a licence web page and renders its messages.
' RequestUrlParams reads the current HttpRequest in one of two forms: an AES-encrypted cloud
' licensing payload, or plain query-string values with encrypted key fields. It then loads the
' matching profile's scheme and parameters. CheckQueryString must run on that object before any
' licence work; on failure it replaces the page form with an error and logs it. SET_UriReplaced
' re-encrypts the cloud payload with a new key and customer number, and Formatting and Messages
' turn keys and response statuses into display text.
Imports AutoprovLibs.v2017.Cloud
Imports AutoprovLibs.v2017.Cloud.Enums
Imports HelpersObnorelPublic.Common
Imports HelpersObnorelPublic.Data
Imports HelpersObnorelPublic.Scripts
Imports AutoprovLibs.v2.libParams
Imports HelpersAutoprov
Imports HelpersAutoprov.Helpers
Imports System.Text
Imports System.Reflection
Imports System.Web
Imports System.Web.UI

''' <summary>
''' Groups the page's resource paths, enums, request parsing, validation, formatting and message
''' display as nested types and shared members.
''' </summary>
Public Class HelpersLicenseForm
    ''' <summary>
    ''' Relative resource paths used by the licence pages; each is resolved against the page's own
    ''' location.
    ''' </summary>
    Public Class URLs
        Public Class Javascripts
            Public Const jQuery = "js/jquery.min.js"
            Public Const jQueryCenter = "js/jquery.center.js"
            Public Const jQueryAK = "js/jquery.ak.js"
        End Class
        Public Class Css
            Public Const License = "css/license.css"
            Public Const LicenseDalmetro = "css/license_dalmetro.css"
            Public Const LicensePrototype = "css/license_prototype.css"
            Public Const LicenseVintage = "css/license_vintage.css"
            ''' <summary>
            ''' Composite format whose {0} is filled with a style name to build a stylesheet path of
            ''' the same shape as the fixed ones above.
            ''' </summary>
            Public Const LicenseFormat = "css/license_{0}.css"
        End Class
        Public Class Images
            Public Const Alert = "images/ico32_alert.png"
            Public Const Info = "images/ico32_info.png"
            Public Const Ok = "images/ico24_ok.png"
            Public Const Warning = "images/ico24_warning.png"
        End Class
    End Class

    Public Enum AlertTypes
        Info = 0
        [Error] = 1
    End Enum
    Public Enum LicenseImportResult
        NotSet
        BadBrand
        LicenseTooOld
        ImportError
    End Enum
    ''' <summary>
    ''' Parsed by name or number from the parentWindow value; a failed parse leaves NotSet, which
    ''' CheckQueryString rejects.
    ''' </summary>
    Public Enum ParentWindow
        NotSet
        TfrmSettingsEditor
        TfrmLicenseSplash
        AADC_IPPHONE_CONFIGURE
        AADC_SETTINGS
        InstanceSettings
        Softphone
    End Enum
    Public Enum SoftphoneApiResponses
        NotSet
        LockPhone
        RestartPhone
        CloseWindow
        TerminatePhone
        ImportLicense
    End Enum

    ''' <summary>
    ''' Holds every value a licence page needs from one request. All parsing happens in the
    ''' constructor, and later code only reads these properties, except UriReplaced, which
    ''' SET_UriReplaced fills.
    ''' </summary>
    Public Class RequestUrlParams
        ''' <summary>
        ''' Scheme, host and path of the current URL, without the query string.
        ''' </summary>
        Public Property UriPartialPath As String
        Public Property UriPartialPathReferer As String
        ''' <summary>
        ''' MiaSDK Salt
        ''' </summary>
        Public Property MiaSDK_Salt As String

        ''' <summary>
        ''' Stays empty until SET_UriReplaced builds the redirect address from the referrer path.
        ''' </summary>
        Public Property UriReplaced As String

        ''' <summary>
        ''' Holds the default (zero) value when the requ value is missing, not numeric or not a
        ''' defined RequestType.
        ''' </summary>
        Public Property cloudRequestType As RequestType = Nothing
        Public Property scheme As New AutoprovLibs.v2.Structures.DB.Scheme
        Public Property schemeParams As New List(Of HelpersAutoprov.PhoneParams.AprParam)
        Public Property libParams As New AutoprovLibs.v2.libParams

        Public Property isDemo As Boolean
        Public Property PhoneState As Integer
        Public Property SchemeGUID As String

        Public Property LicID As String
        ''' <summary>
        ''' Filled by LICID.ParseLICID, and only on the plain query-string path; cloud requests
        ''' leave it empty.
        ''' </summary>
        Public Property LicID_Left As String
        Public Property OldLicID As String
        Public Property OldLicID_Left As String
        Public Property PreviousLicID As String

        Public Property LCID As Integer
        Public Property LangCode As Integer

        Public Property PartnerID As Integer
        Public Property BrandID As Integer
        Public Property CuNr As String

        Public Property Window As ParentWindow 'more explicitely than: Boolean

        Public Property SessionID As String
        Public Property LicenseKey As String

        'client softphone
        Public Property SDKIsInDemoMode As Boolean
        Public Property LocalPCUsername As String
        Public Property LocalIP As String
        ''' <summary>
        ''' A field rather than a property, so reflection over properties does not see it; on the
        ''' cloud path it falls back to LocalIP when empty.
        ''' </summary>
        Public LocalUserIPAddress As String
        Public Property SoftwareVersion As String
        Public Property BuildNumber As String

        'cloud request
        Public Property cloudRequestData As New IncomingParams.Licensing
        ''' <summary>
        ''' Holds the decryption result text when it starts with "[error]"; cloudRequestData then
        ''' keeps its freshly constructed default.
        ''' </summary>
        Public Property AESDecryptionException As String
        Public Property EnableTraces As Boolean = False

        ''' <summary>
        ''' "&_isinternalrealod=1" added.
        ''' </summary>
        ''' <remarks>We can't set phone state changed as long as this flag is True. Otherwise, we loop forever.</remarks>
        Public Property IsInternalRealod As Boolean = False

        ''' <summary>
        ''' Chooses the parsing path from the requ value. Then, on both paths, it applies the
        ''' language default, cleans the customer number and loads the profile named by SchemeGUID.
        ''' defaultLCID is used only when no language code was parsed.
        ''' </summary>
        Public Sub New(requ As HttpRequest, defaultLCID As Integer)
            UriPartialPath = requ.Url.GetLeftPart(UriPartial.Path)
            ' The referrer path is kept because SET_UriReplaced sends the redirect back to the
            ' page that made this request; without a referrer it stays Nothing.
            If requ.UrlReferrer IsNot Nothing Then UriPartialPathReferer = requ.UrlReferrer.GetLeftPart(UriPartial.Path)

            ' Reads only the outer, unencrypted query values (requ, flags, SchemeGUID, Data) into
            ' a Request object.
            Dim cloudRequData As Request = QueryStringToObject(Of Request)(requ.Url.Query, "&")
            EnableTraces = cloudRequData.EnableTraces = "1"
            IsInternalRealod = cloudRequData.IsInternalRealod = "1"

            ' A numeric string parses into any enum even when no member has that value, so
            ' IsDefined resets unknown numbers, such as 999, to the zero default.
            If [Enum].TryParse(CStr(CInt(cloudRequData.requ)), False, cloudRequestType) Then 'not working without the integer cast
                If Not [Enum].IsDefined(GetType(RequestType), cloudRequestType) Then cloudRequestType = Nothing
            End If
            ' Only these two cloud request types carry the encrypted Data payload; every other
            ' request, including one with an unknown requ, takes the plain query-string branch.
            If cloudRequestType = RequestType.eLICLicensing_GetCode_By_ADCode Or cloudRequestType = RequestType.eLICLicensing_GetResult Then

                Dim Profil = HelpersAutoprov.Profiles.GetProfile(cloudRequData.SchemeGUID)
                If Profil IsNot Nothing Then
                    ' The decryption salt is the value of the \WebApp\ParamSalt parameter in the
                    ' profile named by the outer SchemeGUID. If the profile or parameter is
                    ' missing, MiaSDK_Salt stays Nothing.
                    Dim saltParam = Profil.AprParams.Find(Function(x) x.Name = "\WebApp\ParamSalt")
                    If saltParam IsNot Nothing Then MiaSDK_Salt = saltParam.Value
                End If

                Dim rStr As String
                rStr = cloudRequData.Data
                ' Query-string decoding turns each '+' of the encrypted text into a space, so
                ' spaces are mapped back before decryption.
                rStr = Replace(rStr, " ", "+") '\WebApp\ParamSalt
                rStr = AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(rStr, MiaSDK_Salt)
                ' A result starting with "[error]" is treated as a failure message, not as
                ' payload; the field copies below then read the default Licensing object.
                If Not String.IsNullOrEmpty(rStr) AndAlso rStr.StartsWith("[error]", StringComparison.InvariantCultureIgnoreCase) Then
                    AESDecryptionException = rStr
                Else
                    ' The decrypted payload separates pairs with ';'; swapping them for '&' lets
                    ' the same query-string parser fill the Licensing object.
                    rStr = Replace(rStr, ";", "&")
                    cloudRequestData = QueryStringToObject(Of IncomingParams.Licensing)(rStr, "&")
                    Tools.ParseRequestData(cloudRequestData)
                End If
                SessionID = cloudRequestData.SessionID
                BrandID = cloudRequestData.BrandID
                PartnerID = cloudRequestData.PartnerID
                LangCode = CInt(cloudRequestData.LangCode)
                ' LCID copies LangCode here, before the defaultLCID fallback below, so on this
                ' path a zero language code leaves LCID at 0.
                LCID = LangCode
                SchemeGUID = cloudRequestData.SchemeGUID
                LicenseKey = cloudRequestData.LicenseKey
                CuNr = cloudRequestData.CustomerNumber
                PhoneState = cloudRequestData.PhoneState
                BuildNumber = cloudRequestData.BuildNumber

                LicID = cloudRequestData.MachineID
                PreviousLicID = cloudRequestData.PrevMachineID
                SDKIsInDemoMode = cloudRequestData.SDKIsInDemoMode
                SoftwareVersion = cloudRequestData.SoftwareVersion
                LocalPCUsername = cloudRequestData.LocalPCUsername
                LocalIP = cloudRequestData.LocalIP
                LocalUserIPAddress = cloudRequestData.LocalUserIPAddress
                If String.IsNullOrEmpty(LocalUserIPAddress) Then LocalUserIPAddress = LocalIP
                ' On failure TryParse sets Window to NotSet.
                [Enum].TryParse(cloudRequestData.ParentWindow, Window)
            Else
                ' The plain path reads short query keys: id, sessionId, licid, oid, prevlicid,
                ' cunr, aid, pid, bid, lcid, parentWindow. Integer.TryParse leaves 0 for missing
                ' or non-numeric numbers.
                SchemeGUID = requ.QueryString("id")
                SessionID = requ.QueryString("sessionId")
                isDemo = IsNumeric(requ.QueryString("isDemo")) AndAlso requ.QueryString("isDemo") = "1" Or
                    IsNumeric(requ.QueryString("state")) AndAlso requ.QueryString("state") = "1"

                LicID = requ.QueryString("licid")
                OldLicID = requ.QueryString("oid")
                PreviousLicID = requ.QueryString("prevlicid")
                CuNr = requ.QueryString("cunr")
                LicenseKey = requ.QueryString("aid")
                Integer.TryParse(requ.QueryString("pid"), PartnerID)
                Integer.TryParse(requ.QueryString("bid"), BrandID)
                Integer.TryParse(requ.QueryString("lcid"), LangCode)
                [Enum].TryParse(requ.QueryString("parentWindow"), Window)

                ' This literal text in prevlicid is treated as no previous licence.
                If StringsEqual(PreviousLicID, "No license required") Then PreviousLicID = String.Empty

                ' The licence key arrives encrypted with the session ID as key. Restoring '+'
                ' first is needed for the same query-decoding reason as the cloud payload.
                LicenseKey = Replace(LicenseKey, " ", "+")
                LicenseKey = HelpersAutoprov.HelpersNinjaTools.DecryptString(LicenseKey, SessionID)

                ' The decrypted value is reduced once more by GetClearCode before being stored as
                ' LicenseKey.
                LicenseKey = AutoprovLibs.v1.JugglerLicenser.GetClearCode(LicenseKey)

                SoftwareVersion = ""
                OldLicID = Replace(OldLicID, " ", "+")
                OldLicID = HelpersAutoprov.HelpersNinjaTools.DecryptString(OldLicID, SessionID)

                ' Splits each licence ID into its full value and a left part, written into the
                ' *_Left properties.
                HelpersAutoprov.LICID.ParseLICID(LicID, LicID_Left)
                HelpersAutoprov.LICID.ParseLICID(OldLicID, OldLicID_Left)

                ' An old ID equal to the current one is cleared, so later code sees an old ID only
                ' when it differs.
                If OldLicID = LicID Then OldLicID = ""
            End If

            ' Zero means the language code was absent or unparsable on either path.
            If LangCode = 0 Then LangCode = defaultLCID

            ' Customer numbers containing "template" in any letter case are cleared. Otherwise the
            ' number is split on '-', and empty parts and parts starting with '[' are dropped. For
            ' example "AB-[x]--12" becomes "AB-12".
            If CuNr > "" Then

                'If the customer number contains the string "template", it is cleared
                If CuNr.ToLower.IndexOf("template") > -1 Then
                    CuNr = ""
                Else
                    Dim Arr() As String, ArrOut As ArrayList

                    Arr = Split(CuNr, "-")
                    ArrOut = New ArrayList
                    For i As Integer = 0 To Arr.Length - 1
                        If Arr(i) > "" AndAlso Arr(i).StartsWith("[") = False Then
                            ArrOut.Add(Arr(i))
                        End If
                    Next

                    CuNr = ArrayToString(ArrOut, "-")
                End If
            End If

            ' When the profile exists, its scheme, parameters and libParams replace the initial
            ' empty instances. Otherwise those defaults remain, and CheckQueryString then rejects
            ' an empty scheme GUID.
            If Not String.IsNullOrEmpty(SchemeGUID) Then
                Dim prof = HelpersAutoprov.Profiles.GetProfile(SchemeGUID)
                If prof IsNot Nothing Then
                    scheme = prof.Scheme
                    schemeParams = prof.AprParams
                    libParams = prof.LibParams

                    ' Profiles whose XMLLicense response method is true also get base parameter
                    ' set 1 loaded into libParams.
                    If libParams.ParamValueIsTrue("\CompilerValue\License\ResponseMethod\XMLLicense") Then
                        libParams.BaseParams = AutoprovLibs.v2.libParams.ReadBaseParams(1)
                    End If
                End If
            End If
        End Sub
    End Class


    ''' <summary>
    ''' Rebuilds the cloud URL with a replacement licence key and customer number. Every other
    ''' public property of the Licensing type is written from cloudRequestData by reflection, as
    ''' Name=Value pairs joined with ';'. This is the form the constructor decrypts and parses, so a
    ''' request built here goes through the same cloud branch.
    ''' </summary>
    Public Shared Sub SET_UriReplaced(pRequest As RequestUrlParams, newLicenseKey As String, newCustomerNumber As String)
        Dim ArrayData As New ArrayList
        For Each x As PropertyInfo In GetType(IncomingParams.Licensing).GetProperties.ToList
            If StringsEqual(x.Name, "LicenseKey") Then
                ArrayData.Add(String.Format("{0}={1}", x.Name, newLicenseKey))

            ElseIf StringsEqual(x.Name, "CustomerNumber") Then
                ArrayData.Add(String.Format("{0}={1}", x.Name, newCustomerNumber))

            Else
                Dim t = x.GetValue(pRequest.cloudRequestData)
                ' Booleans are written as 1 or 0 rather than True or False.
                If TypeOf t Is Boolean Then t = IIf(CBool(t), 1, 0)
                ArrayData.Add(String.Format("{0}={1}", x.Name, t))

            End If
        Next
        Dim rStr = ArrayToString(ArrayData, ";")
        ' The address points at the referrer path and repeats the request type as a number, the
        ' scheme GUID and the trace flag; it relies on the constructor having set
        ' UriPartialPathReferer and MiaSDK_Salt.
        pRequest.UriReplaced = String.Format("{0}?requ={1}&schemeguid={2}&enabletraces={3}&data={4}",
                                    pRequest.UriPartialPathReferer,
                                    CInt(pRequest.cloudRequestType),
                                    pRequest.SchemeGUID, IIf(pRequest.EnableTraces, 1, 0), AutoprovLibs.v2017.Cloud.AESCrypto.Encryption.String2String(rStr, pRequest.MiaSDK_Salt))
    End Sub

    ''' <summary>
    ''' Returns True only when every precondition holds. Checks run in order and the first failure
    ''' decides the status, so with both an empty session ID and an empty LicID only the session
    ''' error is reported. A failure replaces the whole form with a centred alert and writes an
    ''' error log entry.
    ''' </summary>
    Public Shared Function CheckQueryString(lic As AutoprovLibs.ServerLicense.Lic, request As RequestUrlParams, div_footer As HtmlControls.HtmlGenericControl) As Boolean
        ' Nothing here is the status with value 0, which this method uses as "no error".
        Dim r As HelpersAutoprov.Enums.ResponseStatus = Nothing
        If Not lic.Licensing.Enabled Then
            r = HelpersAutoprov.Enums.ResponseStatus.MODULE_LICENSING_DISABLED

        ElseIf request.SessionID = "" Then
            r = HelpersAutoprov.Enums.ResponseStatus.INCOMING_SESSION_ID_EMPTY

        ElseIf request.LicID = "" Then
            r = HelpersAutoprov.Enums.ResponseStatus.DECODED_MISSING_LicID_EMPTY

        ElseIf request.scheme.GUID = "" Then
            r = HelpersAutoprov.Enums.ResponseStatus.DECODED_MISSING_SchemeGUID_EMPTY

        ElseIf request.BrandID = Nothing Then
            ' Comparing an Integer with Nothing tests for 0, the value left when no brand ID was
            ' parsed.
            r = HelpersAutoprov.Enums.ResponseStatus.DECODED_SchemeBrandID_EMPTY

        ElseIf request.scheme.validUntil.Year > 1899 And request.scheme.validUntil < Today Then
            r = HelpersAutoprov.Enums.ResponseStatus.DECODED_SCHEME_EXPIRED

        ElseIf request.Window = ParentWindow.NotSet Then
            r = HelpersAutoprov.Enums.ResponseStatus.INCOMING_MISSING_parentWindow_EMPTY

        End If

        ' Runs whether or not validation passed, so the footer is hidden for this window even on
        ' the error screen.
        If request.Window = ParentWindow.TfrmSettingsEditor Then div_footer.Visible = False

        ' The message shows the numeric status and its enum name with underscores turned into
        ' spaces, e.g. a status named DECODED_SCHEME_EXPIRED reads "DECODED SCHEME EXPIRED".
        If Not r = Nothing Then
            Dim screen_alert_message = String.Format("ERROR [{0}] {1}", CInt(r), Replace([Enum].GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), r), "_", " "))

            ' The current handler must be a Page with a server form; all of that form's controls
            ' are removed before the alert is written.
            Dim web As Page = HttpContext.Current.Handler
            web.Form.Controls.Clear()
            web.Form.InnerHtml = String.Format("<div style='position:absolute;top:40%;left:40%;text-align:center;'><img src='{0}' /><br>{1}</div>",
                                                URLs.Images.Alert,
                                                screen_alert_message)

            Queries2.NinjaLicensing.AddLicenseErrorLog(r, request.scheme.GUID, request.CuNr, request.LicenseKey, request.LicID, request.BrandID)
        End If

        Return r = Nothing
    End Function

    ''' <summary>
    ''' Removes all spaces and every occurrence of "7107-", not just one at the start; for example "
    ''' 7107-1234" returns "1234".
    ''' </summary>
    Public Shared Function CustomerNumberWithoutPrefix(inCustomerNumber As String) As String
        inCustomerNumber = Replace(inCustomerNumber, " ", "")
        inCustomerNumber = Replace(inCustomerNumber, "7107-", "")
        Return inCustomerNumber
    End Function

    Public Class Formatting
        ''' <summary>The time stamp form of the licence commands: yyyyMMddHHmmss.</summary>
        Public Shared Function AprDate(value As DateTime) As String
            Return value.ToString("yyyyMMddHHmmss")
        End Function
        ''' <summary>
        ''' Splits the key into groups of four, up to five groups, separated by '-'. Only complete
        ''' groups are kept: a 10-character key gives "ABCD-EFGH" and drops its last two characters,
        ''' and a key shorter than 4 gives an empty string.
        ''' </summary>
        Public Shared Function FormatCode(ByVal licenseKey As String) As String
            Dim codeBuilder As New StringBuilder
            If licenseKey > "" Then
                If licenseKey.Length > 3 Then codeBuilder.Append(licenseKey.Substring(0, 4))

                If licenseKey.Length > 7 Then codeBuilder.AppendFormat("-{0}", licenseKey.Substring(4, 4))

                If licenseKey.Length > 11 Then codeBuilder.AppendFormat("-{0}", licenseKey.Substring(8, 4))

                If licenseKey.Length > 15 Then codeBuilder.AppendFormat("-{0}", licenseKey.Substring(12, 4))

                If licenseKey.Length > 19 Then codeBuilder.AppendFormat("-{0}", licenseKey.Substring(16, 4))
            End If
            Return codeBuilder.ToString
        End Function

        ''' <summary>
        ''' Shows the first two groups, masks groups three and four as XXXX, and reveals only the
        ''' last two characters of the fifth group.
        ''' </summary>
        <Obsolete>
        Public Shared Function FormatCodeHidden___OBSOLETE(ByVal licenseKey As String) As String
            Dim codeBuilder As New StringBuilder
            If licenseKey > "" Then
                If licenseKey.Length > 3 Then codeBuilder.Append(licenseKey.Substring(0, 4))

                If licenseKey.Length > 7 Then codeBuilder.AppendFormat("-{0}", licenseKey.Substring(4, 4))

                If licenseKey.Length > 11 Then codeBuilder.Append("-XXXX")

                If licenseKey.Length > 15 Then codeBuilder.Append("-XXXX")

                If licenseKey.Length > 19 Then codeBuilder.AppendFormat("-XX{0}", licenseKey.Substring(18, 2))
            End If
            Return codeBuilder.ToString
        End Function

        ''' <summary>
        ''' For keys of 19 or more characters, the ten characters from index 8 are replaced by ten
        ''' '●', and the result is grouped by four. For example "ABCDEFGHIJKLMNOPQRST" becomes
        ''' "ABCD-EFGH-●●●●-●●●●-●●ST". Shorter keys come back unchanged and ungrouped, and unlike
        ''' FormatCode nothing past the fifth group is cut.
        ''' </summary>
        Public Shared Function FormatCodeHidden(ByVal licenseKey As String) As String
            Dim key As New StringBuilder(licenseKey)
            If key.Length > 18 Then
                key.Remove(8, 8 + 2)
                key.Insert(8, "●", 8 + 2)
                Dim codeBuilder As New StringBuilder
                For i As Integer = 0 To key.Length - 1
                    If i > 0 And i Mod 4 = 0 Then codeBuilder.Append("-")
                    codeBuilder.Append(key(i))
                Next
                Return codeBuilder.ToString
            Else
                Return key.ToString
            End If
        End Function

    End Class

    Public Class Messages
        ''' <summary>
        ''' Writes a localized status message and icon into the given table cells and registers a
        ''' script that moves the alert box under the anchor cell. The two client IDs must be the
        ''' rendered IDs of those elements.
        ''' </summary>
        Public Shared Sub ShowMessage(responseStatus As HelpersAutoprov.Enums.ResponseStatus, request As RequestUrlParams, td_alert_image As HtmlControls.HtmlTableCell, td_alert_message As HtmlControls.HtmlTableCell, div_alert_clientID As String, td_alertAnchor_clientID As String)
            Dim rscMan = Helpers.Resources.GetResourceManager(1033, request.LangCode, "messages")

            Dim screen_alert_message = ""
            ' Each listed status has a resource text; any other status falls through with an empty
            ' message.
            Select Case responseStatus
                Case HelpersAutoprov.Enums.ResponseStatus.DB_CALL_values_empty
                    screen_alert_message = Helpers.Resources.GetString(rscMan, False, "pa_Empty_phone_id")

                Case HelpersAutoprov.Enums.ResponseStatus.DB_PHONE_customer_not_matching
                    screen_alert_message = Helpers.Resources.GetString(rscMan, False, "pa_Customer_does_not_match")

                Case HelpersAutoprov.Enums.ResponseStatus.DB_CALL_Phone_license_combination_not_found
                    screen_alert_message = Helpers.Resources.GetString(rscMan, False, "pa_Phone_license_combination_not_found")

                Case HelpersAutoprov.Enums.ResponseStatus.DB_CALL_SchemeGUID_is_not_existing
                    screen_alert_message = Helpers.Resources.GetString(rscMan, False, "pa_Scheme_does_not_match")

                Case HelpersAutoprov.Enums.ResponseStatus.DB_SchemeBrandID_is_not_a_number
                    screen_alert_message = Helpers.Resources.GetString(rscMan, False, "pa_Scheme_brand_id_has_a_wrong_format")

                Case HelpersAutoprov.Enums.ResponseStatus.DB_SchemeBrandID_is_less_than_ZERO
                    screen_alert_message = Helpers.Resources.GetString(rscMan, False, "pa_Scheme_brand_id_has_a_negative_value")

                Case HelpersAutoprov.Enums.ResponseStatus.FILES_SchemeBrandID_is_not_contained_into_Scheme_INI
                    screen_alert_message = Helpers.Resources.GetString(rscMan, False, "pa_Brand_id_is_not_authorized")

                Case HelpersAutoprov.Enums.ResponseStatus.DB_LicID_is_not_existing
                    screen_alert_message = Helpers.Resources.GetString(rscMan, False, "pa_No_corresponding_license_found_into_db")

                Case HelpersAutoprov.Enums.ResponseStatus.FILES_Could_not_load_template
                    screen_alert_message = Helpers.Resources.GetString(rscMan, False, "pa_Could_not_load_APR_template")

                Case HelpersAutoprov.Enums.ResponseStatus.MODULE_ErrLicCreate
                    screen_alert_message = Helpers.Resources.GetString(rscMan, False, "pa_Error_while_generating_license")

                Case HelpersAutoprov.Enums.ResponseStatus.NINJA_VALIDATION_License_is_not_active
                    screen_alert_message = Helpers.Resources.GetString(rscMan, False, "pa_License_is_not_active")

                Case HelpersAutoprov.Enums.ResponseStatus.NINJA_VALIDATION_LICENCE_SWITCHED_OFF
                    screen_alert_message = Helpers.Resources.GetString(rscMan, False, "pa_License_has_been_deleted")

                Case HelpersAutoprov.Enums.ResponseStatus.NINJA_VALIDATION_LICENCE_COUNTER_ZERO
                    screen_alert_message = Helpers.Resources.GetString(rscMan, False, "pa_License_counter_0_cause_of_update")

                Case HelpersAutoprov.Enums.ResponseStatus.NINJA_VALIDATION_LICENCE_EXPIRED
                    screen_alert_message = Helpers.Resources.GetString(rscMan, False, "pa_License_is_expired")

                Case HelpersAutoprov.Enums.ResponseStatus.NINJA_VALIDATION_MAXPHONES_REACHED
                    screen_alert_message = Helpers.Resources.GetString(rscMan, False, "pa_Max_number_of_licenses_reached")

                Case HelpersAutoprov.Enums.ResponseStatus.NINJA_VALIDATION_BADACCOUNT_IN_DB
                    screen_alert_message = Helpers.Resources.GetString(rscMan, False, "pa_Phone_banned")

                Case HelpersAutoprov.Enums.ResponseStatus.eSERVER_REG_OK, HelpersAutoprov.Enums.ResponseStatus.eMOBILE_REG_OK, HelpersAutoprov.Enums.ResponseStatus.eCLIENTSOFTPHONE_REG_OK
                    screen_alert_message = Helpers.Resources.GetString(rscMan, False, "pa_Phone_registeration_succeeded")

                Case HelpersAutoprov.Enums.ResponseStatus.eSERVER_DEREG_OK, HelpersAutoprov.Enums.ResponseStatus.eCLIENTSOFTPHONE_DEREG_OK
                    screen_alert_message = Helpers.Resources.GetString(rscMan, False, "pa_Phone_deregisteration_succeeded")

            End Select

            ' Unmapped statuses fall back to their enum name with underscores replaced by spaces.
            If screen_alert_message = "" Then screen_alert_message = Replace([Enum].GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), responseStatus), "_", " ")
            ' The "ERROR [n]" prefix is added to every status, including the registration and
            ' deregistration successes.
            screen_alert_message = String.Format("ERROR [{0}] {1}", CInt(responseStatus), screen_alert_message)

            Dim alertImageSrc As String = URLs.Images.Info
            ' The enum order is used as the error boundary: any status numerically below
            ' eSERVER_REG_OK gets the alert icon and is logged, and the rest get the info icon
            ' without logging.
            If responseStatus < HelpersAutoprov.Enums.ResponseStatus.eSERVER_REG_OK Then
                alertImageSrc = URLs.Images.Alert

                Queries2.NinjaLicensing.AddLicenseErrorLog(responseStatus, request.scheme.GUID, request.CuNr, request.LicenseKey, request.LicID, request.BrandID)
            End If

            ' The image is created on every call, so calling this twice on one page adds two
            ' images to the cell.
            Dim img = New WebControls.Image
            td_alert_image.Controls.Add(img)
            img.ImageUrl = alertImageSrc

            td_alert_message.InnerHtml = screen_alert_message

            ' The jQuery snippet runs on document ready and positions the alert absolutely, just
            ' below the anchor cell (its top plus its height, at the same left).
            Dim sb As New StringBuilder
            Dim newLine As String = Environment.NewLine
            sb.Append(newLine & "$(function(){")
            sb.AppendFormat(newLine & "  $('#{0}').css({{", div_alert_clientID) 'clientID
            sb.Append(newLine & "            'position':'absolute',")
            sb.AppendFormat(newLine & "      'top':$('#{0}').position().top + $('#{0}').height(),", td_alertAnchor_clientID)
            sb.AppendFormat(newLine & "      'left':$('#{0}').position().left", td_alertAnchor_clientID)
            sb.Append(newLine & "        });")
            sb.Append(newLine & "});")
            ' Registered under a fixed key, so one page gets one positioning script however many
            ' messages are shown.
            RegStartupScript(sb.ToString, "key_js_license_ShowMessage")
        End Sub
    End Class

End Class
