' Handles softphone license activation and answers requests with either a generated license buffer
' (APR) or a JSON status. DoAction wraps the key-license helpers. Its GenerateKeyAPR checks an
' activation key against the scheme taken from the current HTTP request, checks the phone
' registration, logs it, and then calls GenarateAPR to build the APR bytes from a template file
' and serialized parameters. GenarateDemoAPR builds a demo buffer by trying up to three templates
' in turn. PageTools turns a ResponseStatus into HTML text, and Response wraps results, base64
' license data and an encrypted SoftphoneApi XML command into one JSON object. Much of this reads
' HttpContext.Current, so it only works inside an active request.
Imports System.Web

Imports AutoprovLibs
Imports HelpersAutoprov
Imports HelpersAutoprov.Enums
Imports HelpersAutoprov.PhoneParams
Imports HelpersLicenseForm
Imports HelpersOrdersLibrary
Imports HelpersObnorelPublic

Imports AutoprovConsts.dbTables

Imports Queries2.NinjaLicensing

''' <summary>
''' Outer container; the shared APR builders sit beside the nested DoAction, PageTools and Response
''' classes so each of them can call those builders directly.
''' </summary>
Public Class HelpersLicensing_2015

    ''' <summary>
    ''' Plain data shapes for handler requests and responses, grouped by direction.
    ''' </summary>
    Public Class structures

        Public Class HandlerRequest

            ''' <summary>
            ''' Request fields for a phone registration; RegUnregReason is the same enum that
            ''' GenerateKeyAPR passes on to the license log.
            ''' </summary>
            Public Class RegisterPhone

                Public Property LicenseKeyGUID As String
                Public Property CustomerNumber As String
                Public Property LicenseKey As String

                Public Property RegUnregReason As RegUnregReason

            End Class

        End Class

        Public Class HandlerResponse

            ''' <summary>
            ''' Filled by the Response methods and written out as JSON. LicenseKey holds base64
            ''' text, either the raw APR bytes or the XML built by the cloud tools, and SoftphoneAPI
            ''' holds the encrypted command XML.
            ''' </summary>
            Public Class ResponseSoftphoneAPI

                Public Property [Error] As String

                Public Property ResponseStatus As ResponseStatus
                ''' <summary>
                ''' The enum member name, set next to the numeric status so the JSON carries both
                ''' forms.
                ''' </summary>
                Public Property ResponseStatusString As String

                Public Property LicenseKey As String
                Public Property SoftphoneAPI As String
                Public Property UriReplaced As String

            End Class

        End Class

    End Class

    ''' <summary>
    ''' Instance wrapper over the key helpers. Its field initializers read HttpContext.Current and
    ''' resolve table names when the object is created, so it must be constructed while a request is
    ''' being handled.
    ''' </summary>
    Public Class DoAction

        ''' <summary>
        ''' Starts at 7; the constructor overwrites it with its argument.
        ''' </summary>
        Private TrialDays As Integer = 7

        ''' <summary>
        ''' Read from application state under this key when each instance is created; with no
        ''' current HttpContext, reading Application throws NullReferenceException.
        ''' </summary>
        Private pXLicense As ServerLicense.Lic = HttpContext.Current.Application("AppVarName_License")

        ''' <summary>
        ''' Table names are resolved once per instance and handed to the key-license helper in the
        ''' constructor.
        ''' </summary>
        Private dbTable_LicenseCodes As String = DB.GetTableName(db_ninja_keys_license_codes)
        Private dbTable_LicenseCodesPhoneIds As String = DB.GetTableName(db_ninja_keys_license_codes_phoneids)
        Private dbTable_licenseCodesParams As String = DB.GetTableName(db_ninja_keys_license_codes_params)

        Private pHelpersKeysLicense As v1.KeysLicense
        Private pHelpersKeysLicenseAutoprovisioning As v1.KeysLicense.Autoprovisioning

        ''' <summary>
        ''' Creates both helpers that all the pass-through methods below delegate to.
        ''' </summary>
        Public Sub New(ByVal _trialDays As Integer)
            pHelpersKeysLicense = New v1.KeysLicense(TrialDays, "LICENSE_KEY_SECRET", dbTable_LicenseCodes, dbTable_LicenseCodesPhoneIds, dbTable_licenseCodesParams)
            pHelpersKeysLicenseAutoprovisioning = New v1.KeysLicense.Autoprovisioning
            TrialDays = _trialDays
        End Sub

        Public Function GenerateLicenseKey(ByVal isJuggler As Boolean, ByVal keyDate As DateTime, ByVal isTrialKey As Boolean) As String
            Return pHelpersKeysLicense.GenerateLicenseKey(isJuggler, keyDate, isTrialKey)
        End Function

        ''' <summary>
        ''' This overload passes empty strings for the two trailing RegPhone arguments.
        ''' </summary>
        Public Function RegisterPhone(ByVal activationKey As v1.KeysLicense.Autoprovisioning.JugglerKey, ByVal licID As String) As Boolean
            Return pHelpersKeysLicenseAutoprovisioning.RegPhone(activationKey, licID, "", "")
        End Function
        Public Function RegisterPhone(ByVal phoneIdGUID As String, ByVal licenseKey As String, ByVal licID As String, setInitiated As Boolean) As Boolean
            Return pHelpersKeysLicenseAutoprovisioning.RegPhone(phoneIdGUID, licenseKey, licID, setInitiated)
        End Function

        ''' <summary>
        ''' Both overloads return the helper's ResponseStatus unchanged, so callers map the result
        ''' themselves.
        ''' </summary>
        Public Function UnregisterPhone(ByVal activationKey As v1.KeysLicense.Autoprovisioning.JugglerKey, ByVal licID As String) As ResponseStatus
            Return pHelpersKeysLicenseAutoprovisioning.UnregisterPhone(activationKey, licID)
        End Function
        Public Function UnregisterPhone(ByVal licenseKey As String, ByVal licID As String, licID_Left As String, previousLicID As String) As ResponseStatus
            Return pHelpersKeysLicenseAutoprovisioning.UnregisterPhone(licenseKey, licID, licID_Left, previousLicID)
        End Function

        ''' <summary>
        ''' Pure forwards to the query layer; the three machine-ID arguments are passed through in
        ''' the same order.
        ''' </summary>
        Public Function HasBrandLicense(schemeGUID As String, licID As String, licID_Left As String, previousLicID As String) As Boolean
            Return Queries.Licensing.HasBrandLicense(schemeGUID, licID, licID_Left, previousLicID)
        End Function

        Public Function GetExistingLicenseKey(schemeGUID As String, licID As String, licID_Left As String, previousLidID As String) As String
            Return Queries.Licensing.GetExistingLicenseKey(schemeGUID, licID, licID_Left, previousLidID)
        End Function

        ''' <summary>
        ''' An empty string is inserted as the third GetJugglerKey argument, between the scheme GUID
        ''' and the machine IDs.
        ''' </summary>
        Public Function GetActivationKey(ByVal licenseKey As String, schemeGUID As String, licId As String, licId_Left As String, previousLicId As String) As v1.KeysLicense.Autoprovisioning.JugglerKey
            Return pHelpersKeysLicenseAutoprovisioning.GetJugglerKey(licenseKey, schemeGUID, "", licId, licId_Left, previousLicId)
        End Function

        ''' <summary>
        ''' Results come back only through the ByRef arguments. On each early exit responseStatus
        ''' holds the rejection reason and APR and error are left as they were; they are written
        ''' only after a successful registration check.
        ''' </summary>
        Public Sub GenerateKeyAPR(ByVal licenseKey As String, licenseDate As DateTime, regUnregReason As RegUnregReason, ByVal enableP2PEncryption As Boolean, licId As String, licId_Left As String, previousLicId As String, ByRef responseStatus As ResponseStatus, ByRef APR As Byte(), ByRef [error] As String)

            ' The scheme and its parameters come from the current HTTP request, not from this
            ' method's arguments.
            Dim pRequest As RequestUrlParams = New RequestUrlParams(HttpContext.Current.Request, 1033)
            Dim schemeParams As List(Of AprParam) = pRequest.schemeParams
            Dim activationKey As v1.KeysLicense.Autoprovisioning.JugglerKey = pHelpersKeysLicenseAutoprovisioning.GetJugglerKey(licenseKey, licId, licId_Left, previousLicId)
            ' Test keys and non-brand schemes are matched by scheme GUID. Keys for brand schemes
            ' are matched by brand number instead. Or does not short-circuit, so both operands are
            ' evaluated.
            If activationKey.IsTestKey Or Not pRequest.scheme.isBrand Then
                ' The key passes if its scheme GUID equals either the request scheme's GUID or the
                ' ParentTagStr parameter. For example, a key on scheme A passes a request on
                ' scheme B whose ParentTagStr is A.
                If Not activationKey.SchemeGUID = pRequest.scheme.GUID And Not activationKey.SchemeGUID = GetAprParamValue(pRequest.schemeParams, "\CompilerValue\License\Wizard\ParentTagStr") Then
                    responseStatus = ResponseStatus.PHONE_NOT_REGOSTIRED_ERROR_INVALID_LICENSEKEY_SCEHME_MISMATCH
                    Exit Sub
                End If
            Else

                ' The brand ID starts at -1 and is only replaced by a numeric BrandID parameter; a
                ' missing or non-numeric value is rejected before any cast is tried.
                Dim brandID As Integer = -1
                Dim apParam As String = GetAprParamValue(pRequest.schemeParams, "\Brand\BrandID")
                If IsNumeric(apParam) Then
                    brandID = CType(apParam, Integer)
                Else
                    responseStatus = ResponseStatus.PHONE_NOT_REGOSTIRED_ERROR_INVALID_BRAND_ID_FROM_SCHEME
                    Exit Sub
                End If
                ' A numeric but negative value such as "-3" gets its own status code.
                If brandID < 0 Then
                    responseStatus = ResponseStatus.PHONE_NOT_REGOSTIRED_ERROR_NEGATIVE_BRAND_ID_FROM_SCHEME
                    Exit Sub
                End If
                ' Alternative IDs are separated by semicolons, and non-numeric entries are
                ' skipped. With brand 10 and "12;x;15" the accepted list is {10, 12, 15}. An empty
                ' parameter splits to one empty entry, so only the scheme's brand is accepted.
                Dim alternativeBrandIDs = Split(GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeBrandIDs"), ";")
                Dim activationKeyBrandIDs As New ArrayList(New Object() {brandID})
                For Each altBrandID In alternativeBrandIDs
                    If IsNumeric(altBrandID) Then activationKeyBrandIDs.Add(CType(altBrandID, Integer))
                Next
                If Not activationKeyBrandIDs.Contains(activationKey.BrandID) Then
                    responseStatus = ResponseStatus.PHONE_NOT_REGOSTIRED_ERROR_INVALID_LICENSEKEY_SCEHME_MISMATCH_BRAND_NUMBER
                    Exit Sub
                End If
            End If

            ' This runs after the scheme checks, so a scheme or brand mismatch is reported before
            ' an empty license key.
            If activationKey.LicenseKey = "" Then
                responseStatus = ResponseStatus.PHONE_NOT_REGOSTIRED_ERROR_INVALID_LICENSEKEY
                Exit Sub
            End If

            ' Only the exact text "1" sets this flag; a missing or any other value leaves it
            ' False.
            Dim disableMultiLicensesPerPhone As Boolean = ("1" = GetAprParamValue(schemeParams, "\CompilerValue\DontCheckLicenseCount"))
            ' The registration check uses the key's customer number with the machine IDs taken
            ' from the request.
            responseStatus = pHelpersKeysLicenseAutoprovisioning.CheckRegisterPhone(activationKey.CustomerNumber, activationKey.LicenseKey, pRequest.LicID, pRequest.LicID_Left, pRequest.PreviousLicID, disableMultiLicensesPerPhone)

            ' These three statuses count as success; only they lead to a log entry and APR
            ' generation.
            If responseStatus = ResponseStatus.PHONE_REGISTERED_SUCCESS Or responseStatus = ResponseStatus.PHONE_LICENSE_INFO Or responseStatus = ResponseStatus.PHONE_AUTOUPDATE_INFO Then

                Dim logDetails As New System.Text.StringBuilder()
                AddLicenseLog(activationKey.LicenseKey, pRequest.LicID, pRequest.SoftwareVersion, PhoneStatus.ok, regUnregReason, logDetails.ToString())

                GenarateAPR(pRequest.schemeParams, activationKey, licenseDate, enableP2PEncryption, APR, [error])
                ' Any error text, a Nothing buffer or an empty buffer turns the success status
                ' into CANT_GENERATE_APR, so callers can rely on responseStatus alone.
                If [error] > "" Or APR Is Nothing OrElse APR.Length = 0 Then responseStatus = ResponseStatus.PHONE_NOT_REGOSTIRED_ERROR_CANT_GENERATE_APR
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Template paths and alternative lists are read from the incoming scheme parameters first.
    ''' Then the parameter variable is pointed at a fresh list, so only the license values below and
    ''' the key's own parameters get serialized. The caller's list object is not modified.
    ''' </summary>
    Private Shared Sub GenarateAPR(ByVal schemeParams As List(Of AprParam), ByVal activationKey As v1.KeysLicense.Autoprovisioning.JugglerKey, ByVal licenseDate As DateTime, ByVal enableP2PEncryption As Boolean, ByRef APR As Byte(), ByRef [error] As String)

        Dim apr_template As String = GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\XKYFile")
        Dim apr_template_trial As String = GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\TrialPeriodXKYFile")

        Dim alternativeXKY1Enabled As Boolean = ("1" = GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeXKY_1Enabled"))
        Dim alternativeXKY1 As String = GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeXKY_1File")
        ' Each GUID list is separated by semicolons and is compared whole-entry against the key's
        ' shop article GUID.
        Dim alternativeXKY1GUIDS As String() = Split(GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeXKY_1GUIDS"), ";")
        Dim alternativeXKY2Enabled As Boolean = ("1" = GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeXKY_2Enabled"))
        Dim alternativeXKY2 As String = GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeXKY_2File")
        Dim alternativeXKY2GUIDS As String() = Split(GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\AlternativeXKY_2GUIDS"), ";")

        schemeParams = New List(Of AprParam)
        schemeParams.Add(New AprParam("\System\IsDemoVersion", "0"))
        schemeParams.Add(New AprParam("\License\ActivationID", activationKey.LicenseKey))
        ' Both timestamps use the pattern yyyy-MM-ddTHH-mm-ss, with hyphens between the time parts
        ' as well.
        schemeParams.Add(New AprParam("\License\CreatedAt", Format(licenseDate, "yyyy-MM-ddTHH-mm-ss")))
        schemeParams.Add(New AprParam("\License\TimeBomb", Format(activationKey.ValidUntil, "yyyy-MM-ddTHH-mm-ss")))
        ' ValidDays is always written as 365, whatever the key's own expiry is.
        schemeParams.Add(New AprParam("\License\ValidDays", CStr(365)))

        schemeParams.Add(New AprParam("\License\FirstName", activationKey.Firstname))
        schemeParams.Add(New AprParam("\License\LastName", activationKey.Lastname))
        schemeParams.Add(New AprParam("\License\CompanyName", activationKey.Company))
        schemeParams.Add(New AprParam("\License\CustomerNumber", activationKey.CustomerNumber))

        If enableP2PEncryption Then schemeParams.Add(New AprParam("\P2PEncryption\Enabled", "1"))

        ' The key's own parameters are appended after the fixed license entries.
        For Each param In activationKey.Params
            schemeParams.Add(New AprParam(param.Name, param.Value))
        Next

        Dim parametersFile As String = PhoneParams.SerializeAprParams(schemeParams)

        ' Template choice works like this. A test key uses the trial template only when that path
        ' is set, and otherwise keeps the base template. Any other key is checked against
        ' alternative 1 before alternative 2, and each needs its flag to be "1" and a GUID match.
        ' A GUID listed in both enabled lists therefore selects alternative 1.
        If activationKey.IsTestKey Then
            If apr_template_trial > "" Then apr_template = apr_template_trial
        ElseIf alternativeXKY1Enabled AndAlso Array.IndexOf(alternativeXKY1GUIDS, activationKey.ShopArticleGUID) > -1 Then
            apr_template = alternativeXKY1
        ElseIf alternativeXKY2Enabled AndAlso Array.IndexOf(alternativeXKY2GUIDS, activationKey.ShopArticleGUID) > -1 Then
            apr_template = alternativeXKY2
        End If

        ' An empty path here can come from the base template parameter or from a chosen
        ' alternative whose file parameter is empty.
        If apr_template = "" Then

            [error] = "APR template path is empty"
            Log.WriteLog("License.aspx().GenarateAPR()", "APR template path is empty")
            Exit Sub

        End If
        ' The file is checked before generation so that a bad path yields a clear error message
        ' and a log entry that includes the path.
        If Not InOut.FileIsAccessible(apr_template) Then

            [error] = "APR template is not accessible"
            Log.WriteLog("License.aspx().GenarateAPR()", "APR template is not accessible, path: " & apr_template)
            Exit Sub

        End If

        ' The error text is passed in alongside the template and the serialized parameters;
        ' GenerateKeyAPR then inspects both the error and the buffer.
        APR = HelpersNinjaTools.GenerateKeyBuffer([error], 0, apr_template, parametersFile, "")

    End Sub

    ''' <summary>
    ''' Tries up to three templates, and each later attempt runs only while APR is still Nothing or
    ''' empty: the demo template, then the base template marked as demo, then the default file under
    ''' App_Data. A non-empty APR passed in by the caller therefore skips every attempt. Parameters
    ''' build up in one list, so later attempts also carry the earlier entries.
    ''' </summary>
    Public Shared Sub GenarateDemoAPR(ByVal physicalApplicationPath As String, ByVal customerNumber As String, ByVal licenseKey As String, ByVal brandID As Integer, ByVal schemeGUID As String, ByVal autoprovURL As String, ByVal schemeParams As List(Of AprParam), ByRef APR As Byte(), ByRef [error] As String)

        Dim apr_template As String = GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\XKYFile")
        Dim apr_template_demo As String = GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\DemoXKYFile")
        ' The path is concatenated directly, so physicalApplicationPath must end with a path
        ' separator.
        Dim apr_template_def As String = String.Format("{0}App_Data\xwcg_demo.apr", physicalApplicationPath)
        Dim aprParams As List(Of AprParam) = New List(Of AprParam)

        ' The wizard entries are written only when this parameter is exactly "1".
        Dim writeLicenseURLswithLicDeregister As Boolean = ("1" = GetAprParamValue(schemeParams, "\CompilerValue\WriteLicenseURLswithLicDeregister"))
        If writeLicenseURLswithLicDeregister Then
            Dim noIcon As Boolean = True
            Dim licensing2Enabled As Boolean = False
            Dim licensing2Config As String = ""
            Dim licensing2scheme As Boolean = ("1" = GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\Enabled"))
            Dim onlyHttpRequests As Boolean = ("1" = GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\UseOnlyHttpRequests"))
            Dim forceLicenseURLs As Boolean = ("1" = GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\ForceLicenseURLs"))
            Dim forceLicenseURLsList As String = GetAprParamValue(schemeParams, "\CompilerValue\License\Wizard\ForceLicenseURLsList")
            ' The two entries written below use whatever values licensing2Enabled and
            ' licensing2Config hold after this call; they start as False and empty.
            Software.SetLicenseWizardValues(licensing2Enabled, licensing2Config, noIcon, autoprovURL, schemeGUID, licensing2scheme, onlyHttpRequests, forceLicenseURLs, forceLicenseURLsList)
            ' IIf returns an Object, and CStr turns the chosen 1 or 0 into "1" or "0".
            aprParams.Add(New AprParam("\License\Wizard2\Enabled", CStr(IIf(licensing2Enabled, 1, 0))))
            aprParams.Add(New AprParam("\License\Wizard2\Config", licensing2Config))
        End If

        ' The comparison with "" skips both empty and Nothing values, so absent values add no
        ' entries.
        If customerNumber > "" Then aprParams.Add(New AprParam("\License\CustomerNumber", customerNumber))
        If licenseKey > "" Then aprParams.Add(New AprParam("\License\ActivationID", licenseKey))

        ' The demo template must be both configured and accessible; otherwise this attempt is
        ' skipped silently.
        If apr_template_demo > "" AndAlso InOut.FileIsAccessible(apr_template_demo) Then

            Dim licenseParamsFile As String = PhoneParams.SerializeAprParams(aprParams)
            APR = HelpersNinjaTools.GenerateKeyBuffer([error], 0, apr_template_demo, licenseParamsFile, "")

        End If

        ' Second attempt: the base template, flagged as a demo, with the same constant text for
        ' CreatedAt and TimeBomb instead of key dates.
        If APR Is Nothing OrElse APR.Length = 0 Then

            If apr_template > "" AndAlso InOut.FileIsAccessible(apr_template) Then

                aprParams.Add(New AprParam("\System\IsDemoVersion", "1"))
                aprParams.Add(New AprParam("\License\CreatedAt", "1899-12-31T00-00-00"))
                aprParams.Add(New AprParam("\License\TimeBomb", "1899-12-31T00-00-00"))
                aprParams.Add(New AprParam("\License\ValidDays", CStr(365)))

                Dim licenseParamsFile As String = PhoneParams.SerializeAprParams(aprParams)
                APR = HelpersNinjaTools.GenerateKeyBuffer([error], 0, apr_template, licenseParamsFile, "")

            End If

        End If

        ' Last attempt: the default file. The brand ID entry is added only here.
        If APR Is Nothing OrElse APR.Length = 0 Then

            ' This path is built by String.Format, so it is never empty and only the accessibility
            ' check matters.
            If apr_template_def > "" AndAlso InOut.FileIsAccessible(apr_template_def) Then
                aprParams.Add(New AprParam("\System\IsDemoVersion", "1"))
                aprParams.Add(New AprParam("\Brand\BrandID", CStr(brandID)))
                Dim licenseParamsFile As String = PhoneParams.SerializeAprParams(aprParams)
                APR = HelpersNinjaTools.GenerateKeyBuffer([error], 0, apr_template_def, licenseParamsFile, "")
            End If

        End If

    End Sub

    Public Class PageTools

        ''' <summary>
        ''' Uses the status's Description attribute as a resource key and falls back to the enum
        ''' name when the lookup is empty or starts with the not-found marker. It then
        ''' backslash-escapes quotes, turns underscores into spaces (in resource text too) and wraps
        ''' the number and the text in two spans. For example, an undescribed member X_Y with value
        ''' 5 gives &lt;span&gt;5&lt;/span&gt;&lt;span&gt;X Y&lt;/span&gt;.
        ''' </summary>
        Public Shared Function GetEnumDescription_v2(ByVal rm As System.Resources.ResourceManager, ByVal responseStatus As ResponseStatus) As String

            Dim rs_name As String = responseStatus.ToString()

            ' The field is found by name, so the status must be a defined enum member; an
            ' undefined value has no field, and fi would be Nothing.
            Dim fi As System.Reflection.FieldInfo = responseStatus.GetType().GetField(responseStatus.ToString())
            Dim attributes As Global.System.ComponentModel.DescriptionAttribute() = DirectCast(fi.GetCustomAttributes(GetType(Global.System.ComponentModel.DescriptionAttribute), False), Global.System.ComponentModel.DescriptionAttribute())

            If attributes.Length > 0 Then

                rs_name = Helpers.Resources.GetString(rm, False, attributes(0).Description)
                If rs_name = "" OrElse rs_name.StartsWith("(NOT FOUND!)") Then rs_name = responseStatus.ToString()

            End If

            ' Quotes are only prefixed with a backslash; no HTML encoding is applied to the text
            ' placed inside the spans.
            rs_name = Replace(rs_name, "'", "\'")
            rs_name = Replace(rs_name, """", "\""")
            rs_name = Replace(rs_name, "_", " ")

            rs_name = String.Format("<span>{0}</span><span>{1}</span>", CType(responseStatus, Integer), rs_name)

            Return rs_name

        End Function

        ''' <summary>
        ''' Same lookup and fallback as GetEnumDescription_v2, but underscores are kept and the
        ''' number is shown in a smaller italic span followed by a space and the text.
        ''' </summary>
        Public Shared Function GetEnumDescription(ByVal rm As System.Resources.ResourceManager, ByVal responseStatus As ResponseStatus) As String

            Dim rs_name As String = responseStatus.ToString()

            Dim fi As System.Reflection.FieldInfo = responseStatus.GetType().GetField(responseStatus.ToString())
            Dim attributes As Global.System.ComponentModel.DescriptionAttribute() = DirectCast(fi.GetCustomAttributes(GetType(Global.System.ComponentModel.DescriptionAttribute), False), Global.System.ComponentModel.DescriptionAttribute())

            If attributes.Length > 0 Then

                rs_name = Helpers.Resources.GetString(rm, False, attributes(0).Description)
                If rs_name = "" OrElse rs_name.StartsWith("(NOT FOUND!)") Then rs_name = responseStatus.ToString()

            End If

            rs_name = Replace(rs_name, "'", "\'")
            rs_name = Replace(rs_name, """", "\""")

            rs_name = String.Format("<span style=""font-style:italic; font-size:80%;"">{0}</span> {1}", CType(responseStatus, Integer), rs_name)

            Return rs_name

        End Function

    End Class

    ''' <summary>
    ''' Builds a SoftphoneApi document with a TimeStamp node and a Command node. Nodes are appended
    ''' under ChildNodes(1), so this relies on XmlInitXmlDoc placing the root as the document's
    ''' second child.
    ''' </summary>
    Public Shared Function BuildXmlSoftphoneApi(ByVal sessionID As String, ByVal responseType As SoftphoneApiResponses, ByVal encrypt As Boolean, ByVal skipResetSettings As Boolean) As String

        Dim xmlDoc = HelpersObnorelPublic.XML.XmlBuilder.XmlInitXmlDoc("SoftphoneApi")

        HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, xmlDoc.ChildNodes(1), "TimeStamp", New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", Formatting.AprDate(DateTime.UtcNow)), "")

        Dim nodeAttributes As New List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute)
        ' The command value is the enum member's name, not its number.
        nodeAttributes.Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", [Enum].GetName(GetType(HelpersLicenseForm.SoftphoneApiResponses), responseType)))
        If skipResetSettings Then nodeAttributes.Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("SkipResetSettings", "1"))
        HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, xmlDoc.ChildNodes(1), "Command", nodeAttributes, "")

        Dim xmlString As String = xmlDoc.OuterXml
        ' When encryption is requested, the session ID is the encryption input; every caller in
        ' this file passes True.
        If encrypt Then xmlString = HelpersNinjaTools.EncryptString(xmlString, sessionID)
        Return xmlString

    End Function

    Public Class Response

        ''' <summary>
        ''' Resolves localized status text through the license_ENUMSTR resource using the numeric
        ''' status. It then sends it as the error text of a response without APR, with "0" as the
        ''' session ID and no reset skip.
        ''' </summary>
        Public Shared Sub DoResponse(ByVal responseStatus As ResponseStatus, ByVal lcid As Integer)

            Dim rs_name As String = [Enum].GetName(GetType(ResponseStatus), responseStatus)
            rs_name = Replace(rs_name, "_", " ")
            Dim rm As System.Resources.ResourceManager = Helpers.Resources.GetResourceManager(1033, lcid, "")
            rs_name = HelpersObnorelPublic.Resources.GetString(rm, "license_ENUMSTR", "", CType(responseStatus, Integer), False)

            DoResponse(responseStatus, Nothing, 0, False, rs_name)

        End Sub

        ''' <summary>
        ''' LicenseKey and SoftphoneAPI are set only when APR has bytes; otherwise they stay Nothing
        ''' and the JSON carries just the status and the error.
        ''' </summary>
        Public Shared Sub DoResponse(ByVal responseStatus As ResponseStatus, ByVal APR As Byte(), ByVal sessionID As String, ByVal skipResetSettings As Boolean, ByVal [error] As String)

            Dim responseSoftphoneAPI As structures.HandlerResponse.ResponseSoftphoneAPI = New structures.HandlerResponse.ResponseSoftphoneAPI

            responseSoftphoneAPI.Error = [error]
            responseSoftphoneAPI.ResponseStatus = responseStatus
            responseSoftphoneAPI.ResponseStatusString = [Enum].GetName(GetType(ResponseStatus), responseStatus)

            If APR IsNot Nothing AndAlso APR.Length > 0 Then
                responseSoftphoneAPI.LicenseKey = Convert.ToBase64String(APR)
                responseSoftphoneAPI.SoftphoneAPI = BuildXmlSoftphoneApi(sessionID, SoftphoneApiResponses.ImportLicense, True, skipResetSettings)
                ' Only the buffer's size is logged, not its content.
                Log.Licensing("APR length: " & Common.GetFileSize(APR.Length, False), "")
            End If

            json.ResponseJSonObject(responseSoftphoneAPI)

        End Sub

        ''' <summary>
        ''' Builds a cloud licensing response from the key and the request. License details are
        ''' filled only when registered is True. The flag matching the action type is set, expiry
        ''' days are computed, phones with status ok are counted, and the result is serialized to
        ''' base64 XML in LicenseKey.
        ''' </summary>
        Public Shared Function GetResponseSoftphoneAPI(ByVal responseStatus As ResponseStatus, ByVal pRequest As RequestUrlParams, ByVal isInBasicMode As Boolean, ByVal softphoneLicense As v1.KeysLicense.Autoprovisioning.JugglerKey, ByVal actionType As v2017.Cloud.Response_Licensing.License.ActionType, registered As Boolean, ByVal [error] As String) As structures.HandlerResponse.ResponseSoftphoneAPI

            Dim pRequestLicensing As New v2017.Cloud.IncomingParams.Licensing
            With pRequestLicensing
                .BrandID = softphoneLicense.BrandID
                .CustomerNumber = softphoneLicense.CustomerNumber
                ' The LCID is fixed at 1031 here, whatever the request carries.
                .LCID = 1031
                .LicenseKey = softphoneLicense.LicenseKey
                .MachineID = pRequest.LicID
                .PrevMachineID = pRequest.PreviousLicID
                .ParentWindow = pRequest.Window
                .SchemeGUID = softphoneLicense.SchemeGUID
                .SessionID = pRequest.SessionID
            End With
            Dim xmlResponseLicense = v2017.Cloud.Tools.InitResponseLicense(pRequestLicensing)

            With xmlResponseLicense
                If registered Then
                    .CustomerNumber = softphoneLicense.CustomerNumber
                    .LicenseKey = softphoneLicense.LicenseKey
                    .IsTrial = softphoneLicense.IsTestKey
                    .IsActive = softphoneLicense.IsActive
                    .ValidUntil = softphoneLicense.ValidUntil
                    .InvoiceNumber = softphoneLicense.InvoiceNumber
                    ' A key with no license date gets a fixed constant date instead of
                    ' DateTime.MinValue.
                    .LicenseDate = IIf(softphoneLicense.LicenseDate = DateTime.MinValue, New Date(1899, 12, 31), softphoneLicense.LicenseDate)
                    .LicenseKey = softphoneLicense.LicenseKey
                    ' TrialRequestedOn takes the license date only for test keys; other keys get
                    ' the same constant date.
                    .TrialRequestedOn = IIf(softphoneLicense.IsTestKey, softphoneLicense.LicenseDate, New Date(1899, 12, 31))
                End If
                ' Any action type other than these three sets no success flag.
                Select Case actionType
                    Case v2017.Cloud.Response_Licensing.License.ActionType.Registration
                        .ActionRegistrationSuccess = True
                    Case v2017.Cloud.Response_Licensing.License.ActionType.Unregistration
                        .ActionUnregistrationSuccess = True
                    Case v2017.Cloud.Response_Licensing.License.ActionType.LicenseCheck
                        .ActionLicenseCheckSuccess = True
                End Select
            End With
            v2017.Cloud.Tools.SetExpiryDays(xmlResponseLicense)

            ' Only phones whose status is ok count as registered, while NumberOfLicenses comes
            ' from the key's original counter, so a key with 3 licenses and 2 ok phones reports 3
            ' and 2.
            Dim registeredPhones = softphoneLicense.PhoneIDs.FindAll(Function(x As v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID) x.PhoneStatus = PhoneStatus.ok)
            xmlResponseLicense.NumberOfLicenses = softphoneLicense.LicenseCounterOrig
            xmlResponseLicense.RegisteredPhones = registeredPhones.Count
            xmlResponseLicense.Registered = registered
            ' Unregistered requests pass True as the second flag, so SDK functionality is computed
            ' for the unlicensed case.
            xmlResponseLicense.SDKLicensedFunctionality = v2017.Cloud.Tools.GetSDKFunctionality(pRequest.libParams, Not registered, isInBasicMode)

            ' Settings reset is skipped only when the request comes from the TfrmLicenseSplash
            ' window.
            Dim skipResetSettings As Boolean = (pRequest.Window = ParentWindow.TfrmLicenseSplash)

            Return New structures.HandlerResponse.ResponseSoftphoneAPI() With {
                .Error = [error],
                .ResponseStatus = responseStatus,
                .ResponseStatusString = [Enum].GetName(GetType(ResponseStatus), responseStatus),
                .LicenseKey = v2017.Cloud.Tools.BuildXML(Consts.g_GLOBAL_LOG, Nothing, v2017.Cloud.Enums.RequestType.Licensing, pRequest.cloudRequestData, xmlResponseLicense, v2017.Cloud.Enums.XmlOutputFormat.base64_encoded),
                .SoftphoneAPI = BuildXmlSoftphoneApi(pRequest.SessionID, SoftphoneApiResponses.ImportLicense, True, skipResetSettings),
                .UriReplaced = pRequest.UriReplaced
            }

        End Function

        ''' <summary>
        ''' Writes the object from GetResponseSoftphoneAPI straight to the JSON response.
        ''' </summary>
        Public Shared Sub DoResponse(ByVal responseStatus As ResponseStatus, ByVal pRequest As RequestUrlParams, isInBasicMode As Boolean, ByVal softphoneLicense As v1.KeysLicense.Autoprovisioning.JugglerKey, ByVal actionType As v2017.Cloud.Response_Licensing.License.ActionType, registered As Boolean, ByVal [error] As String)

            json.ResponseJSonObject(GetResponseSoftphoneAPI(responseStatus, pRequest, isInBasicMode, softphoneLicense, actionType, registered, [error]))

        End Sub

    End Class

End Class
