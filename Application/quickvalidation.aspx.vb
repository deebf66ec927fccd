Imports System.Web
Imports System.Xml
Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports HelpersObnorelPublic.Data
Imports AutoprovLibs.v2
Imports HelpersObnorelPublic.Crypt

''' <summary>
''' Answers a licence-validation request. The nested QueryString constructor reads and decrypts the
''' request, filling its fields or collecting errors. ResponsePage then sends one of two answers: an
''' XML list of those errors, or the licence XML template filled from the key's database record.
''' Both answers go through ResponseXML, which encrypts them unless the request asked for clear XML.
''' </summary>
Public Class global_quickvalidation

#Region " :: Class variables "

    ''' <summary>
    ''' Shared fields for the current response and request. ResponsePage sets both on each call, and
    ''' the QueryString constructor reads requ, so ResponsePage must set them before it builds a
    ''' QueryString.
    ''' </summary>
    Private Shared resp As HttpResponse
    Private Shared requ As HttpRequest

#End Region


#Region " :: Page definition "

    ''' <summary>
    ''' Entry point. It turns off browser, proxy and server caching for the answer and adds a marker
    ''' header. It then builds the QueryString, and any error collected there turns the answer into
    ''' the error XML instead of the licence XML.
    ''' </summary>
    Public Shared Sub ResponsePage()
        resp = HttpContext.Current.Response

        With resp
            .Cache.SetCacheability(HttpCacheability.NoCache)
            ' An expiry one minute in the past makes the answer already stale when it arrives.
            .Cache.SetExpires(Now.AddMinutes(-1))
            .Cache.SetNoStore()
            .Cache.SetNoServerCaching()
            .Cache.SetAllowResponseInBrowserHistory(False)
            .Cache.SetValidUntilExpires(False)
            .Cache.SetRevalidation(HttpCacheRevalidation.AllCaches)

            .Headers.Add("melvarex_provisioning", "valid")
        End With

        ' This must be assigned before New QueryString, whose constructor reads the request
        ' through requ.
        requ = HttpContext.Current.Request
        Dim QS As New QueryString

        If QS.Exceptions.Count > 0 Then
            DoResponseError(QS)
        Else
            DoResponseXML(QS)
        End If
    End Sub

    ''' <summary>
    ''' Overload used by DoResponseXML: it appends one more error to those already collected and
    ''' sends the whole list.
    ''' </summary>
    Private Shared Sub DoResponseError(ByVal QS As QueryString, ByVal exCode As QueryString.ExceptionCode, innerException As Exception)
        QS.Exceptions.Add(New QueryString.qsException(exCode, innerException))
        DoResponseError(QS)
    End Sub

    ''' <summary>
    ''' Builds a Cloud_Provisioning document with one Exception element per collected error,
    ''' carrying the numeric code and the enum member name as its message.
    ''' </summary>
    Private Shared Sub DoResponseError(ByVal QS As QueryString)

        Dim xmlDoc As XmlDocument = HelpersObnorelPublic.XML.XmlBuilder.XmlInitXmlDoc("Cloud_Provisioning")

        ' The document's second child node, ChildNodes(1), is the parent of Exceptions; with a
        ' leading XML declaration, that is the root element.
        Dim xmlExceptions As XmlNode = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, xmlDoc.ChildNodes(1), "Exceptions", "")
        For Each ex As global_quickvalidation.QueryString.qsException In QS.Exceptions
            Dim exAttr As New List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute)
            With exAttr
                .Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("code", ex.exCode))
                .Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("message", ex.exMessage))
            End With
            Dim xmlException As XmlNode = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, xmlExceptions, "Exception", exAttr, "")

            ' Each inner exception is nested inside the one added before it, so the XML mirrors
            ' the chain: Exception, then InnerException, then its InnerException, and so on.
            Dim xmlInnerException As XmlNode = Nothing
            Do Until ex.innerException Is Nothing
                Dim innerAttr As New List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute)
                With innerAttr
                    .Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Message", ex.innerException.Message))
                    .Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("StackTrace", ex.innerException.StackTrace))
                End With
                Dim toElement As XmlNode = xmlException
                If Not xmlInnerException Is Nothing Then toElement = xmlInnerException
                xmlInnerException = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, toElement, "InnerException", innerAttr, "")

                ' The loop advances by overwriting the stored field, so when it ends,
                ' ex.innerException is Nothing for this qsException.
                ex.innerException = ex.innerException.InnerException
            Loop

        Next

        ' The answer is clear or encrypted as the request asked, using the key and IV the
        ' constructor derived.
        ResponseXML(xmlDoc, QS.ResponseClearXML, QS.Salt_AES_IV, QS.Salt_AES_KEY)

    End Sub

    ''' <summary>
    ''' Fills the licence XML template named by the profile parameter with the record of the
    ''' requested key and phone. It sets the IsDemoVersion flag from the key's state and the phone
    ''' count. A missing path, file or node, or XML that fails to load, sends an error answer
    ''' instead.
    ''' </summary>
    Private Shared Sub DoResponseXML(ByVal QS As QueryString)
        Dim jjk As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey
        Dim licVersionPath As String = PhoneParams.GetAprParamValue(QS.Profile.AprParams, "\CompilerValue\License\Wizard\LicenseXML")
        Dim isTest As Boolean = False
        ' For the fixed test key combined with either test customer number, the customer number is
        ' inserted before the file extension. For example, wizard.xml with customer number N
        ' becomes wizard_N.xml.
        If QS.LicenseKey = "00000000000000000000" AndAlso (Common.StringsEqual(QS.CustomerNumber, "ZZZZZZZZ") Or Common.StringsEqual(QS.CustomerNumber, "CALRANEX_CALNEVAN")) Then
            isTest = True
            If Not String.IsNullOrEmpty(licVersionPath) Then
                Dim s1 As String = licVersionPath.Substring(0, licVersionPath.LastIndexOf("."))
                Dim s2 As String = licVersionPath.Substring(licVersionPath.LastIndexOf("."))
                licVersionPath = String.Format("{0}_{1}{2}", s1, QS.CustomerNumber, s2)
            End If
        End If

        ' Each failure below sends a single-error answer and stops. The codes tell apart a missing
        ' path, an inaccessible file, XML that fails to load and a missing node.
        If String.IsNullOrEmpty(licVersionPath) Then
            DoResponseError(QS, QueryString.ExceptionCode.CompilerValue_License_Wizard_LicenseXML_not_defined, Nothing)
            Exit Sub
        End If

        If Not InOut.FileIsAccessible(licVersionPath) Then
            DoResponseError(QS, QueryString.ExceptionCode.CompilerValue_License_Wizard_LicenseXML_file_not_accessible, Nothing)
            Exit Sub
        End If

        Dim xmlDoc As New XmlDocument
        Try
            xmlDoc.Load(licVersionPath)
        Catch ex As Exception
            DoResponseError(QS, QueryString.ExceptionCode.CompilerValue_License_Wizard_LicenseXML_xml_loading_error, ex)
            Exit Sub
        End Try
        ' Both nodes are looked up before either is checked, so a missing License node is reported
        ' ahead of a missing IsDemoVersion node.
        Dim xmlStoreLic As XmlNode = xmlDoc.SelectSingleNode("/Store/License")
        Dim xmlSystemIsDemoVersion As XmlNode = xmlDoc.SelectSingleNode("/Store/System/IsDemoVersion")
        If xmlStoreLic Is Nothing Then
            DoResponseError(QS, QueryString.ExceptionCode.CompilerValue_License_Wizard__Strore_License_node_does_not_exist, Nothing)
            Exit Sub
        End If
        If xmlSystemIsDemoVersion Is Nothing Then
            DoResponseError(QS, QueryString.ExceptionCode.CompilerValue_License_Wizard__Store_System_IsDemoVersion_node_does_not_exist, Nothing)
            Exit Sub
        End If
        ' The server licence held in application state. It is passed to the licence sync and
        ' supplies the list of schemes exempt from the date check.
        Dim lic As AutoprovLibs.ServerLicense.Lic = Web.HttpContext.Current.Application("AppVarName_License")

        Dim tnNinjaKeysLicenseCodes As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
        Dim tnNinjaKeysLicenseCodesHardwareIDs As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_hardwareids)
        Dim tnNinjaKeysLicenseCodesPhoneIDs As String = DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
        ' Trial length has a floor of 7 days: a scheme with 0 or 5 trial days gives 7, and one
        ' with 30 gives 30.
        Dim days As Integer = Math.Max(QS.Profile.Scheme.trialDays, 7)
        Dim jk As New AutoprovLibs.v1.KeysLicense(days, "YOUR_16_CHAR_KEY", tnNinjaKeysLicenseCodes, tnNinjaKeysLicenseCodesHardwareIDs, tnNinjaKeysLicenseCodesPhoneIDs)
        Dim ajj As New AutoprovLibs.v1.KeysLicense.Autoprovisioning

        ' mustBeRefreshed allows one sync and retry. jkIsInvalid becomes the IsDemoVersion text.
        ' jkIsTest skips the seat check. skipValidUntilCheck skips the licence-date override.
        Dim mustBeRefreshed As Boolean = False
        Dim jkIsInvalid As Boolean = False
        Dim jkIsTest As Boolean = False
        Dim skipValidUntilCheck As Boolean = False
        jjk = New AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey
        ' Test requests get an in-memory active key instead of a database lookup: its ValidUntil
        ' year of 1899 means no expiry, and its licence date lies far in the future.
        If isTest Then
            jkIsTest = True
            skipValidUntilCheck = True
            With jjk
                .IsActive = True
                .Deleted = False
                .CustomerNumber = "00000000"
                .LicenseKey = QS.LicenseKey
                .LicenseDate = New Date(2099, 12, 31)
                .ValidUntil = New Date(1899, 12, 31)
            End With
        Else
            ' Looks the key up together with the phone ID. If the key is unknown, or the phone is
            ' not among its phones, SyncLicenses runs once for this key and the lookup repeats.
            ' After that second pass, processing continues with whatever was returned.
            Do
                jjk = ajj.GetJugglerKey(QS.LicenseKey, QS.LICID, String.Empty, QS.PreviousLicID)
                If Not String.IsNullOrEmpty(jjk.LicenseKey) AndAlso jjk.PhoneIDs.Count > 0 Then
                    Dim jjkPhone1 As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID = jjk.PhoneIDs.Find(Function(x) x.PhoneId = QS.LICID)
                    If Not jjkPhone1 Is Nothing Then
                        Exit Do
                    End If
                End If

                If Not mustBeRefreshed Then
                    mustBeRefreshed = True
                    Dim f1 As AutoprovLibs.v2.Structures.Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
                    Dim p1 As List(Of AutoprovLibs.v2.Structures.Sync.SyncResult) = HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(lic, f1, 5, HelpersAutoprov.Enums.Sync.RequestType.RegisterLicense, QS.LicenseKey)

                    Continue Do
                End If
                Exit Do
            Loop
        End If

        ' A key is invalid when it is deleted, inactive or past ValidUntil. A ValidUntil in year
        ' 1899 means no expiry, so 1899-12-31 never fails while a date before today does.
        If jjk.Deleted Then jkIsInvalid = True
        If Not jjk.IsActive Then jkIsInvalid = True
        If jjk.ValidUntil.Year > 1899 And jjk.ValidUntil < Today Then jkIsInvalid = True

        ' Seat check for real keys that are still valid. A phone not yet listed is registered
        ' without counting. A listed phone is refused when the other phones with status 0 already
        ' reach LicenseCounter: with a counter of 2, two others make it invalid, while one other
        ' lets it pass and reactivates it by GUID if its own status is not 0.
        If Not jkIsInvalid And Not jkIsTest Then
            Dim jjkPhone2 As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID = jjk.PhoneIDs.Find(Function(x) x.PhoneId = QS.LICID)

            If jjkPhone2 Is Nothing Then
                ajj.RegPhone(jjk, QS.LICID, "", "")
            Else
                Dim phonesCount As Integer = jjk.PhoneIDs.FindAll(Function(x) Not x.PhoneId = QS.LICID And x.PhoneStatus = 0).Count

                If phonesCount >= jjk.LicenseCounter Then
                    jkIsInvalid = True
                Else
                    If Not jjkPhone2.PhoneStatus = 0 Then
                        ajj.RegPhone(jjkPhone2.GUID, jjk.LicenseKey, QS.LICID, True)
                    End If
                End If
            End If
        End If

        ' For non-test keys whose scheme appears in the server licence's skipLicenseDateCheck
        ' list, the date written to CreatedAt is moved far into the future.
        If Not jjk.IsTestKey And Not skipValidUntilCheck Then
            If Not lic.skipLicenseDateCheck Is Nothing AndAlso Not lic.skipLicenseDateCheck.Find(Function(x) x.SchemeGUID = jjk.SchemeGUID) Is Nothing Then
                jjk.LicenseDate = New Date(2099, 12, 31)
            End If
        End If


        ' An invalid key is reported as a demo version: the text is True when the key is invalid
        ' and False otherwise.
        xmlSystemIsDemoVersion.InnerText = jkIsInvalid.ToString

        Dim xmlField As XmlNode = Nothing

        ' Each XPath begins with //, so the search covers the whole document, not only the part
        ' under Store/License. A node that is not found is left unchanged.
        xmlField = xmlStoreLic.SelectSingleNode("//ActivationID") : If Not xmlField Is Nothing Then xmlField.InnerText = jjk.LicenseKey
        xmlField = xmlStoreLic.SelectSingleNode("//CreatedAt") : If Not xmlField Is Nothing Then xmlField.InnerText = Format(jjk.LicenseDate, "yyyy-MM-ddTHH:mm:ss")
        xmlField = xmlStoreLic.SelectSingleNode("//TimeBomb") : If Not xmlField Is Nothing Then xmlField.InnerText = Format(jjk.ValidUntil, "yyyy-MM-ddTHH:mm:ss")
        xmlField = xmlStoreLic.SelectSingleNode("//CustomerNumber") : If Not xmlField Is Nothing Then xmlField.InnerText = jjk.CustomerNumber

        ' Empty name fields are written as a dash, so these nodes are never blank.
        xmlField = xmlStoreLic.SelectSingleNode("//FirstName") : If Not xmlField Is Nothing Then xmlField.InnerText = IIf(String.IsNullOrEmpty(jjk.Firstname), "-", jjk.Firstname)
        xmlField = xmlStoreLic.SelectSingleNode("//LastName") : If Not xmlField Is Nothing Then xmlField.InnerText = IIf(String.IsNullOrEmpty(jjk.Lastname), "-", jjk.Lastname)
        xmlField = xmlStoreLic.SelectSingleNode("//CompanyName") : If Not xmlField Is Nothing Then xmlField.InnerText = IIf(String.IsNullOrEmpty(jjk.Company), "-", jjk.Company)

        ResponseXML(xmlDoc, QS.ResponseClearXML, QS.Salt_AES_IV, QS.Salt_AES_KEY)

    End Sub

    ''' <summary>
    ''' Clear mode writes the document as it is. Otherwise the indented XML text is encrypted with
    ''' AES-256 in CBC mode over UTF-8, using the derived key and IV, and written as a string.
    ''' </summary>
    Private Shared Sub ResponseXML(ByVal xmlDoc As XmlDocument, responseClearXml As Boolean, ByVal AES_IV As String, ByVal AES_KEY As String)

        If responseClearXml Then
            HelpersObnorelPublic.XML.XmlBuilder.XmlResponseToPage(xmlDoc, False)
        Else
            Dim strXML As String = HelpersObnorelPublic.XML.Converts.IndentXML(xmlDoc)
            Dim strAES As New AES(AES_KEY, AES_IV, 256, System.Security.Cryptography.CipherMode.CBC, System.Text.Encoding.UTF8)
            Dim strResponse As String = strAES.EncryptData(strXML)
            HTTP.ResponseString(strResponse)
        End If

    End Sub

    ''' <summary>
    ''' Returns a name/value attribute pair for a parameter element.
    ''' </summary>
    Private Shared Function GetParamsAttributes(ByVal paramName As String, ByVal paramValue As String) As List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute)

        Dim prmAttr As New List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute)
        prmAttr.Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("name", paramName))
        prmAttr.Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("value", paramValue))

        Return prmAttr

    End Function

#End Region


#Region " :: Class "

    ''' <summary>
    ''' The decoded request. Its constructor validates the parameters, finds the profile, derives
    ''' the AES salt and decrypts the payload, filling the fields below or adding to Exceptions,
    ''' which ResponsePage checks.
    ''' </summary>
    Private Class QueryString

        ''' <summary>
        ''' The AES IV and key derived from the session ID and the profile's import key. They
        ''' decrypt the request and encrypt the answer.
        ''' </summary>
        Friend Salt_AES_IV As String
        Friend Salt_AES_KEY As String

        Friend Profile As AutoprovLibs.v2.Structures.AutoprovProfile
        Friend Exceptions As New List(Of QueryString.qsException)

        Friend SchemeGUID As String
        Friend LicenseKey As String
        Friend LICID As String
        Friend PreviousLicID As String
        Friend CustomerNumber As String
        Friend BrandID As Integer
        Friend BuildNumber As Integer
        Friend IsDemo As Boolean
        Friend ResponseClearXML As Boolean

#Region " Query string class "

        ''' <summary>
        ''' Target of QueryStringToObject: each property receives, as text, the decrypted parameter
        ''' of the same name, read with ';' as the separator.
        ''' </summary>
        Friend Class qsParamsStr

            Public Property aid As String
            Public Property licid As String
            Public Property prevlicid As String
            Public Property customernumber As String
            Public Property tagstr As String
            Public Property brandid As String
            Public Property buildnumber As String
            Public Property isdemo As String
            Public Property responseclearxml As String

        End Class

#End Region

#Region " Exceptions subroutine "

        ''' <summary>
        ''' Codes sent in the error XML. Each member's name becomes the message text.
        ''' </summary>
        Friend Enum ExceptionCode
            try_catch_exception = 1001
            query_string_should_not_be_empty_dude = 1013

            scheme_guid_not_defined_in_query_string = 1063
            session_id_not_defined_in_query_string = 1075

            db_is_not_accessible = 1081
            profile_not_found_or_no_active_profile_found = 1091
            salt_xmlimportkey_not_defined = 1095

            empty_scheme_guid = 2013
            profile_not_found = 2021
            profile_has_no_brand_id_defined = 2211
            profile_defined_brand_id_is_0 = 2213
            profile_has_no_param_salt_defined = 2231

            scheme_guid_not_defined_in_encrypted_data = 3465
            scheme_guid_and_tagstr_do_not_match = 3467
            brand_id_not_defined_in_encrypted_data = 3471

            license_key_not_defined_in_encrypted_data = 3481
            phone_id_not_defined_in_encrypted_data = 3483

            scheme_guid_in_qs_does_not_match_with_encrypted_data = 3581
            brand_id_in_qs_does_not_match_with_encrypted_data = 3581

            CompilerValue_License_Wizard_LicenseXML_not_defined = 5121
            CompilerValue_License_Wizard_LicenseXML_file_not_accessible = 5125
            CompilerValue_License_Wizard_LicenseXML_xml_loading_error = 5129
            CompilerValue_License_Wizard__Strore_License_node_does_not_exist = 5351
            CompilerValue_License_Wizard__Store_System_IsDemoVersion_node_does_not_exist = 5355
        End Enum

        ''' <summary>
        ''' One collected error. exMessage is the enum member's name, so code 1075 gives
        ''' session_id_not_defined_in_query_string.
        ''' </summary>
        Friend Class qsException
            Friend exCode As Integer
            Friend exMessage As String
            Friend innerException As Exception
            Public Sub New(ByVal code As ExceptionCode, ByVal ex As Exception)
                exCode = code
                exMessage = [Enum].GetName(GetType(ExceptionCode), code)
                innerException = ex
            End Sub
        End Class

#End Region

        ''' <summary>
        ''' Runs in this order: session ID, scheme, active profile, import key, decryption, then
        ''' fields. Up to the decryption, the first failure stops the constructor; the final field
        ''' checks add every failure. Any exception becomes code 1001 with the exception attached.
        ''' </summary>
        Public Sub New()

            Try
                ' Spaces are turned back into '+', because URL decoding turns the plus signs of
                ' the encrypted text into spaces.
                Dim str As String = Replace(requ.Params("str"), " ", "+")
                Dim sch As String = requ.Params("sch")
                Dim sessionID As String = requ.Params("sessionid")

                If String.IsNullOrEmpty(sessionID) Then
                    Exceptions.Add(New QueryString.qsException(QueryString.ExceptionCode.session_id_not_defined_in_query_string, Nothing))
                    Exit Sub
                End If
                If String.IsNullOrEmpty(sch) Then
                    Exceptions.Add(New QueryString.qsException(QueryString.ExceptionCode.scheme_guid_not_defined_in_query_string, Nothing))
                    Exit Sub
                End If

                Dim qsIsEmpty As Boolean = String.IsNullOrEmpty(requ.Url.Query)

                Dim forceInsertProfiles As Boolean = False
                Dim ProfileIsActiveAndValid As Boolean

                ' Tries the profile for the scheme. If none is active and valid, it checks that
                ' the database is reachable, sets the AppVarName_Profiles application variable to
                ' True and tries once more. The second pass leaves the loop whatever it finds.
                Do
                    Profile = Profiles.GetProfile(sch)
                    ProfileIsActiveAndValid = False

                    If Not Profile Is Nothing Then
                        ' A profile is valid when it has a GUID and the active flag, and its
                        ' validUntil is either in year 1899 (no limit) or later than yesterday, so
                        ' a scheme ending today still passes.
                        If Not String.IsNullOrEmpty(Profile.Scheme.GUID) And Profile.Scheme.active And (Profile.Scheme.validUntil.Year = 1899 Or Profile.Scheme.validUntil > Today.AddDays(-1)) Then
                            ProfileIsActiveAndValid = True
                        End If
                    End If

                    If ProfileIsActiveAndValid Or forceInsertProfiles Then
                        Exit Do
                    End If

                    If Not SQL2.DbIsAccessible() Then
                        Exceptions.Add(New QueryString.qsException(QueryString.ExceptionCode.db_is_not_accessible, Nothing))
                        Exit Sub
                    End If

                    Application.SetApplicationGlobalVariable("AppVarName_Profiles", True)
                    forceInsertProfiles = True
                Loop

                If Not ProfileIsActiveAndValid Then
                    Exceptions.Add(New QueryString.qsException(QueryString.ExceptionCode.profile_not_found_or_no_active_profile_found, Nothing))
                    Exit Sub
                End If


                ' The profile parameter \WebApp\XMLImportKey is the secret half of the AES key;
                ' without a value, nothing can be decrypted.
                Dim aprParamSalt As PhoneParams.AprParam = Profile.AprParams.Find(Function(x) x.Name = "\WebApp\XMLImportKey")

                If aprParamSalt Is Nothing OrElse String.IsNullOrEmpty(aprParamSalt.Value) Then
                    Exceptions.Add(New QueryString.qsException(QueryString.ExceptionCode.salt_xmlimportkey_not_defined, Nothing))
                    Exit Sub
                End If

                ' The IV is the first 16 characters of the hex3 MD5 of the session ID. The key is
                ' the hex3 MD5 of that IV followed by the import key.
                Salt_AES_IV = MD5.MD5Hash(sessionID, MD5.MD5Format.hex3).Substring(0, 16)
                Salt_AES_KEY = MD5.MD5Hash(Salt_AES_IV & aprParamSalt.Value, MD5.MD5Format.hex3)

                Dim strAES As New AES(Salt_AES_KEY, Salt_AES_IV, 256, System.Security.Cryptography.CipherMode.CBC, System.Text.Encoding.UTF8)
                Dim strDecrypted As String = strAES.DecryptData(str)

                ' If the decrypted text yields no licid, it is treated as Base64 of UTF-8, decoded
                ' and parsed once more.
                Dim qsParam As QueryString.qsParamsStr = QueryStringToObject(Of QueryString.qsParamsStr)(strDecrypted, ";")
                If String.IsNullOrEmpty(qsParam.licid) Then
                    strDecrypted = Common.Base64Decode(strDecrypted, Common.Base64Coding.UTF8)
                    qsParam = QueryStringToObject(Of QueryString.qsParamsStr)(strDecrypted, ";")
                End If

                SchemeGUID = qsParam.tagstr
                LicenseKey = qsParam.aid
                LICID = qsParam.licid
                PreviousLicID = qsParam.prevlicid
                CustomerNumber = qsParam.customernumber
                ' Values that do not parse leave BrandID and BuildNumber at 0.
                Int32.TryParse(qsParam.brandid, BrandID)
                Int32.TryParse(qsParam.buildnumber, BuildNumber)
                ' Both flags are set for the text True or 1 and stay False for anything else.
                IsDemo = Common.StringsEqual(qsParam.isdemo, True) Or Common.StringsEqual(qsParam.isdemo, "1")
                ResponseClearXML = Common.StringsEqual(qsParam.responseclearxml, True) Or Common.StringsEqual(qsParam.responseclearxml, "1")

                ' The checks from here on add every mismatch instead of stopping, so one answer
                ' can list several codes.
                If Not String.Equals(SchemeGUID, sch) Then
                    Exceptions.Add(New QueryString.qsException(QueryString.ExceptionCode.scheme_guid_in_qs_does_not_match_with_encrypted_data, Nothing))
                End If

                If String.IsNullOrEmpty(LicenseKey) Then
                    Exceptions.Add(New QueryString.qsException(QueryString.ExceptionCode.license_key_not_defined_in_encrypted_data, Nothing))
                End If

                If String.IsNullOrEmpty(LICID) Then
                    Exceptions.Add(New QueryString.qsException(QueryString.ExceptionCode.phone_id_not_defined_in_encrypted_data, Nothing))
                End If

            Catch ex As Exception
                Exceptions.Add(New QueryString.qsException(QueryString.ExceptionCode.try_catch_exception, ex))
                Exit Sub
            End Try

        End Sub

    End Class

#End Region

End Class
