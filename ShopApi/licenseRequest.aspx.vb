' Handles a license API request made through the page's query string and answers it with an XML
' document written to the response. Page_Init first checks the caller's IP against the scheme's
' allow list and checks that licensing is enabled in the application license. It then calls
' RequestLicenseKey, which parses the query string into a QueryString object and gets a
' RequestLicense result, either from local database queries or from a remote server over an
' encrypted POST. The result goes to the full ResponseXML overload, or to the error overload for
' any failure, and that call ends processing.
Imports AutoprovLibs.v1.KeysLicense.Autoprovisioning
Imports System.Web.Security
Imports System.IO
Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports System.Web
Imports System.IO.Stream
Imports System.Net
Imports System.Net.Mail
Imports System.Xml
Imports System.Xml.XPath

Partial Public Class licenseRequest
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Application license read from Application state in Page_Init; later methods use its
    ''' Licensing settings, customer GUID and salt key, so it must be set before RequestLicenseKey
    ''' runs.
    ''' </summary>
    Dim objLicense As AutoprovLibs.ServerLicense.Lic

    Partial Private Class QueryString
        ''' <summary>
        ''' NotSet means the parse succeeded; any other value makes the full ResponseXML overload
        ''' hand over to the error overload instead of writing license data.
        ''' </summary>
        Public QueryStringError As [Error]
        Public QueryStringErrorString As String
        Public RequestType As Enums.ServiceRequestType
        ''' <summary>
        ''' For every request type except CreateLicense, supplies the existing key and its date,
        ''' which are echoed in the response and sent in the LicenseKey column of a remote request.
        ''' </summary>
        Public JugglerKey As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey
        Public CustomerGUID As String
        Public PartnerID As String
        Public SchemeGUID As String
        Public BrandID As Int32
        Public InvoiceNumber As String
        Public CustomerNumber As String
        Public Firstname As String
        Public Lastname As String
        Public Company As String
        Public Quantity As Int32
        Public IsTestRequest As Boolean
        ''' <summary>
        ''' Only the internal Terminate path reads this value.
        ''' </summary>
        Public DateOfTermination As Date

        ''' <summary>
        ''' Codes are grouped by hundreds for each area. When no explicit message is given, the
        ''' error overload of ResponseXML builds the message shown to the client from the member
        ''' name, so renaming a member changes that text.
        ''' </summary>
        Public Enum [Error] As Integer
            NotSet = 0
            Service_is_disabled = 100
            Remote_host_not_allowed_to_use_this_service = 101
            No_request_type_defined = 102
            Partner_GUID_not_found_or_empty_in_the_autoprovisioning_license = 109
            Scheme_GUID_is_empty_in_the_request_url_please_check_parameter_named_SID = 111

            License_key_is_empty_in_the_request_url_please_check_parameter_named_AID = 211
            License_key_cannot_be_found_in_the_database = 212
            No_matching_between_license_key_and_request_scheme_GUID = 213
            License_key_has_already_been_deleted = 251

            Customer_number_is_empty_in_the_request_url_please_check_parameter_named_CUNR = 301
            Invoice_number_is_empty_in_the_request_url_please_check_parameter_named_INVNR = 311
            Quantity_is_empty_or_not_in_the_correct_format_in_the_request_url_please_check_parameter_named_QTY = 321
            Cannot_decrypt_parameter_CUNR_please_use_BASE64_UTF8_encoding = 351
            Cannot_decrypt_parameter_INVNR_please_use_BASE64_UTF8_encoding = 353
            Cannot_decrypt_parameter_FIRSTNAME_please_use_BASE64_UTF8_encoding = 355
            Cannot_decrypt_parameter_LASTNAME_please_use_BASE64_UTF8_encoding = 357
            Cannot_decrypt_parameter_COMPANY_please_use_BASE64_UTF8_encoding = 359

            Profile_not_found = 501
            Profile_is_not_active = 503
            Profile_is_flagged_as_brand = 505
            Profile_validation_date_expired = 507
            Brand_ID_is_0_or_not_defined = 511

            Found_a_previous_request_for_these_customer__invoice__profile_in_the_database = 601

            DateOfTermination_is_empty_or_not_in_the_correct_format_in_the_request_url_please_check_parameter_named_DATEOFTERMINATION = 701
            DateOfTermination_cannot_be_in_the_past = 705

            Cannot_read_application_license = 1011
            Try_catch_error = 1021
            Remote_server_not_accessible_500 = 1500
            Remote_server_error_response = 1511
            Remote_server_returns_wrong_key_format = 1521
            Request_type_not_allowed_for_this_scheme = 2113
        End Enum


        ''' <summary>
        ''' Sets the RequestType field as a side effect and also returns it. The input is
        ''' lowercased, then compared with the enum member names in turn, and the first match wins.
        ''' Empty or Nothing input (VB treats Nothing as "" in the &gt; comparison), or a value with
        ''' no match, leaves NoRequestTypeDefined.
        ''' </summary>
        Private Function GetRequestType(strRequestType As String) As Enums.ServiceRequestType
            RequestType = Enums.ServiceRequestType.NoRequestTypeDefined

            If strRequestType > "" Then
                strRequestType = strRequestType.ToLower

                If strRequestType = System.Enum.GetName(GetType(Enums.ServiceRequestType), Enums.ServiceRequestType.CreateLicense) Then
                    RequestType = Enums.ServiceRequestType.CreateLicense

                ElseIf strRequestType = System.Enum.GetName(GetType(Enums.ServiceRequestType), Enums.ServiceRequestType.IncreaseLicense) Then
                    RequestType = Enums.ServiceRequestType.IncreaseLicense

                ElseIf strRequestType = System.Enum.GetName(GetType(Enums.ServiceRequestType), Enums.ServiceRequestType.DecreaseLicense) Then
                    RequestType = Enums.ServiceRequestType.DecreaseLicense

                ElseIf strRequestType = System.Enum.GetName(GetType(Enums.ServiceRequestType), Enums.ServiceRequestType.Terminate) Then
                    RequestType = Enums.ServiceRequestType.Terminate

                ElseIf strRequestType = System.Enum.GetName(GetType(Enums.ServiceRequestType), Enums.ServiceRequestType.CancelTermination) Then
                    RequestType = Enums.ServiceRequestType.CancelTermination

                ElseIf strRequestType = System.Enum.GetName(GetType(Enums.ServiceRequestType), Enums.ServiceRequestType.ResetLicense) Then
                    RequestType = Enums.ServiceRequestType.ResetLicense

                End If
            End If

            Return RequestType
        End Function
    End Class


    ''' <summary>
    ''' Runs the steps in order: the IP check, then loading the license from Application state, then
    ''' the Enabled check, then the request itself. Each failing step writes its own error XML and
    ''' exits, so later steps never see a rejected caller.
    ''' </summary>
    Protected Overloads Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        If Not IsAllowedToUseThisService(Request.QueryString("sid")) Then
            Exit Sub
        End If

        Try
            objLicense = Application("AppVarName_License")
        Catch ex As Exception
            Dim error1 As New QueryString("")
            error1.QueryStringError = 1011
            ResponseXML(error1)
            Exit Sub
        End Try

        If Not objLicense.Licensing.Enabled Then
            Dim error1 As New QueryString("")
            error1.QueryStringError = QueryString.Error.Service_is_disabled
            ResponseXML(error1)
            Exit Sub
        End If

        ' The request runs only on the first GET, not on postbacks. Any exception that escapes
        ' RequestLicenseKey is turned into a Try_catch_error response here.
        If Not Me.IsPostBack Then
            Try
                RequestLicenseKey()

            Catch ex As Exception
                Dim aryError As ArrayList
                Dim err As Exception

                '
                ' Error an Server versenden
                '
                err = ex
                aryError = New ArrayList

                ' Walks the InnerException chain from the outermost exception inward, so the
                ' client sees every nested message joined by the separator, in that order.
                Do While Not err Is Nothing
                    aryError.Add(err.Message)
                    err = err.InnerException
                Loop

                Dim error1 As New QueryString(Common.ArrayToString(aryError, " ////// "))
                error1.QueryStringError = QueryString.Error.Try_catch_error
                ResponseXML(error1)
                Exit Sub
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Checks whether the calling host is allowed to use this service for the given scheme
    ''' </summary>
    Private Function IsAllowedToUseThisService(schemeGUID As String) As Boolean
        ' A missing or empty SID can't be matched to any restriction list, so it is rejected at
        ' once with its own code and text.
        If String.IsNullOrEmpty(schemeGUID) Then
            Dim error1 As New QueryString("")
            error1.QueryStringError = QueryString.Error.Scheme_GUID_is_empty_in_the_request_url_please_check_parameter_named_SID
            error1.QueryStringErrorString = "Please check the SID-param in the uri! This param cannot be empty!"
            ResponseXML(error1)
            Return False
        End If

        Dim isAllowed As Boolean = False
        Dim httpRequest As HttpRequest = HttpContext.Current.Request
        Dim remoteAddress As String = httpRequest.ServerVariables("REMOTE_ADDR")
        ' Loads the IP restriction entries for this scheme. Every entry and every IP in it is
        ' checked, and one match anywhere is enough.
        Dim restrictions As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_API_IP_restrictions) = AutoprovLibs.v2.Queries.Licensing.Get_API_IP_Restrictions(False, schemeGUID)

        For Each restriction As AutoprovLibs.v2.Structures.DB.ninja_keys_license_API_IP_restrictions In restrictions
            For Each ip As String In restriction.IPs
                ' Strips the dots and tests whether digits remain. A dotted IPv4 entry becomes all
                ' digits and is compared as plain text with REMOTE_ADDR. Anything else, such as a
                ' host name or an IPv6 literal with colons, is resolved through DNS, and each
                ' resolved address is compared instead.
                If Not IsNumeric(Replace(ip, ".", "")) Then
                    Dim addresses As IPAddress() = Dns.GetHostAddresses(ip)

                    For Each address As IPAddress In addresses
                        If address.ToString = remoteAddress Then
                            isAllowed = True
                            ' This leaves only the resolved-address loop, so later entries are
                            ' still checked or resolved. isAllowed stays True, so the result does
                            ' not change.
                            Exit For
                        End If
                    Next

                ElseIf ip = remoteAddress Then
                    isAllowed = True
                    Exit For
                End If
            Next
        Next

        ' On rejection the error response is written here, and the caller only needs to stop on
        ' False.
        If Not isAllowed Then
            Dim error1 As New QueryString("")
            error1.QueryStringError = QueryString.Error.Remote_host_not_allowed_to_use_this_service
            error1.QueryStringErrorString = String.Format("Not allowed to use this service. IP ""{0}"" not authorized! Please check the SID-param in the uri!", remoteAddress)
            ResponseXML(error1)
        End If

        Return isAllowed
    End Function


    ''' <summary>
    ''' Process to request a license key
    ''' </summary>
    Private Sub RequestLicenseKey()
        Dim LicenseKey As String
        ' The QueryString constructor reads the request's query string together with the license's
        ' customer GUID and salt key, and records any validation problem in QueryStringError.
        Dim QueryString As New QueryString(objLicense.customerGUID, objLicense.saltKey, Me.Request.QueryString)


        If Not QueryString.QueryStringError = QueryString.Error.NotSet Then
            ResponseXML(QueryString)
            Exit Sub
        End If

        ' ResetLicense is accepted for one fixed scheme GUID only; every other scheme gets error
        ' 2113 before any internal or remote call is made.
        If QueryString.RequestType = Enums.ServiceRequestType.ResetLicense AndAlso Not QueryString.SchemeGUID = "6c5b17d5f660462cad2226eafe9c27c1" Then
            Dim error1 As New QueryString("")
            error1.QueryStringError = QueryString.Error.Request_type_not_allowed_for_this_scheme
            error1.QueryStringErrorString = "Request type not allowed for this scheme"
            ResponseXML(error1)
            Exit Sub
        End If


        Dim objLicenseRequest As AutoprovSharedLibs.Licenser.RequestLicense

        ' The license setting decides the source: local database queries when UseInternRequest is
        ' set, otherwise the encrypted remote server call.
        If objLicense.Licensing.UseInternRequest Then
            objLicenseRequest = RequestKeyFromInternal(QueryString)

        Else
            objLicenseRequest = RequestKeyFromServer(QueryString)
        End If



        LicenseKey = objLicenseRequest.LicenseKey

        ' A key with the prefix "error" (case-insensitive) is a server error message, not a key,
        ' and this check runs before any request-type branch. The error overload later splits that
        ' text on ";" to find a code and a message.
        If LicenseKey > "" AndAlso LicenseKey.ToLower.StartsWith("error") Then
            '
            ' Fehlermeldung vom Server
            '
            Dim error1 As New QueryString("")
            error1.QueryStringError = QueryString.Error.Remote_server_error_response
            error1.QueryStringErrorString = LicenseKey
            ResponseXML(error1)

        ElseIf QueryString.RequestType = Enums.ServiceRequestType.CreateLicense Then
            ' The raw key is reduced to its clear code, and only a result of 16 to 32 characters
            ' is accepted. For example, a 15-character result is blanked and answered with error
            ' 1521.
            LicenseKey = AutoprovLibs.v1.JugglerLicenser.GetClearCode(LicenseKey)
            Dim now_ As Date = Now

            If LicenseKey = "" OrElse LicenseKey.Length < 16 OrElse LicenseKey.Length > 32 Then
                LicenseKey = ""
            End If

            If LicenseKey = "" Then
                Dim error1 As New QueryString("")
                error1.QueryStringError = QueryString.Error.Remote_server_returns_wrong_key_format
                ResponseXML(error1)

            Else
                ' The key is stored locally only for a non-test request served by the remote
                ' server. With UseInternRequest the flag passed to SaveLicense is therefore always
                ' False here. now_ is used for both date arguments, so they match the LicenseDate
                ' in the response.
                If Not QueryString.IsTestRequest And Not objLicense.Licensing.UseInternRequest Then
                    Dim tmpValidUntil As Date = New Date(1899, 12, 31)   ' DATABASE NOW VALIDUNTIL MUST BE NOT NULL, CANNOT USE "" AS DATE

                    '
                    ' Add new license to database
                    '
                    Queries2.NinjaLicensing.SaveLicense(objLicense.Licensing.UseInternRequest, QueryString.CustomerGUID, "", "", "", QueryString.InvoiceNumber, QueryString.CustomerNumber, _
                                                       QueryString.SchemeGUID, QueryString.BrandID, now_, LicenseKey, _
                                                       QueryString.Quantity, 1, False, now_, tmpValidUntil, QueryString.Firstname, QueryString.Lastname, QueryString.Company)
                End If

                ResponseXML(QueryString, LicenseKey, now_, objLicenseRequest)
            End If

        ElseIf QueryString.RequestType = Enums.ServiceRequestType.IncreaseLicense Then
            '
            ' Update license from database
            '
            Queries2.NinjaLicensing.UpdateLicense(QueryString.JugglerKey.LicenseKey, QueryString.Quantity)

            ' Increase writes the new quantity to the local database whatever the source and test
            ' flag were. The response repeats the key and date from the parsed key rather than
            ' values from the result.
            ResponseXML(QueryString, QueryString.JugglerKey.LicenseKey, QueryString.JugglerKey.LicenseDate, objLicenseRequest)

        ElseIf QueryString.RequestType = Enums.ServiceRequestType.DecreaseLicense Then
            '
            ' Delete license from database
            '
            Queries2.NinjaLicensing.RemoveLicense(QueryString.SchemeGUID, QueryString.JugglerKey.LicenseKey)

            ' Decrease removes the local license row for this scheme and key, then answers with
            ' the key data as it was parsed.
            ResponseXML(QueryString, QueryString.JugglerKey.LicenseKey, QueryString.JugglerKey.LicenseDate, objLicenseRequest)

        ElseIf QueryString.RequestType = Enums.ServiceRequestType.Terminate Then
            '
            ' Mark license for termination
            '
            ResponseXML(QueryString, QueryString.JugglerKey.LicenseKey, QueryString.JugglerKey.LicenseDate, objLicenseRequest)

        ElseIf QueryString.RequestType = Enums.ServiceRequestType.CancelTermination Then
            '
            ' Cancel termination for a license
            '
            ResponseXML(QueryString, QueryString.JugglerKey.LicenseKey, QueryString.JugglerKey.LicenseDate, objLicenseRequest)



        ElseIf QueryString.RequestType = Enums.ServiceRequestType.ResetLicense Then
            '
            ' Reset license to factory state
            '
            ResponseXML(QueryString, "", New Date(1899, 12, 31), objLicenseRequest)
        End If
    End Sub


    ''' <summary>
    ''' Erteilt die Lizenz auf sich selbst (Server lizenziert sich selbst)
    ''' </summary>
    ''' <param name="QS">QueryString mit allen Eingabedaten</param>
    ''' <returns>Jugglerkey oder "" (bei ResetLicense)</returns>
    ''' <remarks>Für ResetLicense wird ein leerer string im Key erwartet und zurückgegeben</remarks>
    Private Function RequestKeyFromInternal(QS As QueryString) As AutoprovSharedLibs.Licenser.RequestLicense
        Dim RL As New AutoprovSharedLibs.Licenser.RequestLicense

        ' A non-empty PartnerID replaces CustomerGUID on the shared QueryString instance, so the
        ' caller sees the changed value after this returns.
        If Not String.IsNullOrEmpty(QS.PartnerID) Then
            QS.CustomerGUID = QS.PartnerID
        End If

        ' Dispatches each request type to its own query with the parsed fields. A type with no
        ' matching case returns the newly constructed, empty RequestLicense.
        Select Case QS.RequestType
            Case Enums.ServiceRequestType.CreateLicense
                RL = Queries2.ShopLicenses.RequestLicense(objLicense.Licensing.UseInternRequest, QS.CustomerGUID, QS.SchemeGUID, objLicense.saltKey, QS.BrandID, QS.InvoiceNumber, QS.CustomerNumber, QS.Quantity, 1, QS.Firstname, QS.Lastname, QS.Company, False, False, QS.IsTestRequest)

            Case Enums.ServiceRequestType.IncreaseLicense
                RL = Queries2.ShopLicenses.UpdateLicense(objLicense.Licensing.UseInternRequest, QS.CustomerGUID, QS.SchemeGUID, QS.CustomerNumber, QS.InvoiceNumber, QS.JugglerKey.LicenseKey, QS.Quantity)

            Case Enums.ServiceRequestType.DecreaseLicense
                RL = Queries2.ShopLicenses.RemoveLicense(objLicense.Licensing.UseInternRequest, QS.CustomerGUID, QS.SchemeGUID, QS.CustomerNumber, QS.InvoiceNumber, QS.JugglerKey.LicenseKey)

            Case Enums.ServiceRequestType.Terminate
                RL = Queries2.ShopLicenses.TerminateLicense(objLicense.Licensing.UseInternRequest, QS.CustomerGUID, QS.SchemeGUID, QS.JugglerKey.LicenseKey, QS.DateOfTermination)

            Case Enums.ServiceRequestType.CancelTermination
                RL = Queries2.ShopLicenses.CancelTermination(objLicense.Licensing.UseInternRequest, QS.CustomerGUID, QS.SchemeGUID, QS.JugglerKey.LicenseKey)

            Case Enums.ServiceRequestType.ResetLicense
                RL = AutoprovLibs.v2017.Queries.PhoneLicensing.ResetLicense(objLicense, QS.SchemeGUID, QS.JugglerKey.LicenseKey)

        End Select

        Return RL
    End Function


    ''' <summary>
    ''' Holt die Lizenz vom remote-Server
    ''' </summary>
    ''' <param name="QS">QueryString mit allen Eingabedaten</param>
    ''' <returns>Jugglerkey oder "" (bei ResetLicense)</returns>
    ''' <remarks>Für ResetLicense wird ein leerer string im Key erwartet und zurückgegeben</remarks>
    Private Function RequestKeyFromServer(QS As QueryString) As AutoprovSharedLibs.Licenser.RequestLicense
        Dim RL As New AutoprovSharedLibs.Licenser.RequestLicense
        ' The 12-letter random part is sent openly as sessionid in the URL. The body is encrypted
        ' with that part plus a fixed suffix, and the reply is decrypted with the same combined
        ' key, so the remote side must add the same suffix to read the body.
        Dim rndSaltKey As String = Common.GetRandomString(12, Enums.RamdomType.Alphabetic)
        Dim rndSaltKey_Remote As String = rndSaltKey & "REMOTE_SALT_KEY_PLACEHOLDER"
        Dim buffer As Byte() = BuildRequestData(rndSaltKey_Remote, QS)
        Dim strURL As String


        strURL = String.Format("{0}&sessionid={1}", objLicense.Licensing.RequestURL, rndSaltKey)

        ' This sets the allowed protocols for the whole process through ServicePointManager, not
        ' only for this request.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

        Dim request As HttpWebRequest = DirectCast(WebRequest.Create(strURL), HttpWebRequest)

        ' 5 * 60 * 1000 = 300000 ms, which is five minutes, applied both to waiting for the
        ' response and to each stream read or write.
        Dim Timeout As Integer = 5 * 60 * 1000
        request.Method = "POST"
        request.ContentType = "Application/Octet-Stream"
        request.ContentLength = buffer.Length
        request.Timeout = Timeout
        request.ReadWriteTimeout = Timeout

        ' The body is written before the Try, so a connection failure here propagates to Page_Init
        ' and becomes a Try_catch_error response rather than being handled by the WebException
        ' branch below.
        Dim requestStream = request.GetRequestStream()
        requestStream.Write(buffer, 0, buffer.Length)
        requestStream.Flush()
        requestStream.Close()

        Try
            Using response As HttpWebResponse = request.GetResponse

                If Not response Is Nothing Then
                    ' HttpWebRequest throws WebException for error statuses. A success status
                    ' other than 200 skips decoding and returns the empty RequestLicense.
                    If response.StatusCode = HttpStatusCode.OK Then
                        Dim responseStream As Stream = response.GetResponseStream
                        Dim ReadStream As New BinaryReader(responseStream)
                        Dim intContentLength As Integer = Convert.ToInt32(response.ContentLength)
                        ' Reads exactly as many bytes as the Content-Length header declares.
                        Dim aryBuffer As Byte() = ReadStream.ReadBytes(intContentLength)

                        RL = Data.DeserializeObject("", aryBuffer, rndSaltKey_Remote)

                        responseStream.Dispose()
                        responseStream.Close()
                        response.Dispose()
                        response.Close()
                    End If
                End If
            End Using

        Catch ex As WebException
            ' The nested WebException messages become an error response. The function still
            ' returns the default RequestLicense to its caller.
            Dim aryError As ArrayList
            Dim err As Exception = ex

            aryError = New ArrayList()

            Do While Not err Is Nothing
                aryError.Add(err.Message)
                err = err.InnerException
            Loop

            Dim error1 As New QueryString(Common.ArrayToString(aryError, " ////// "))
            ResponseXML(error1)
        End Try

        Return RL
    End Function


    ''' <summary>
    ''' Baut aus einem lokalen Request aus den Parameter den remoteRequest
    ''' </summary>
    ''' <param name="saltKey">Der Schlüssel, mit dem die Anfragedaten verschlüsselt werden</param>
    ''' <param name="QS"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BuildRequestData(saltKey As String, QS As QueryString) As Byte()
        ' Packs the request into a DataSet named "Licensing" with a single one-row table named
        ' "Data". The column names and types form the contract with the remote server.
        Dim ds As New DataSet("Licensing")
        Dim dt As New DataTable("Data")

        With dt
            .Columns.Add(New DataColumn("RequestType", GetType(Int32)))
            .Columns.Add(New DataColumn("LicenseKey", GetType(String)))
            .Columns.Add(New DataColumn("SaltKey", GetType(String)))
            .Columns.Add(New DataColumn("CustomerGUID", GetType(String)))
            .Columns.Add(New DataColumn("SchemeGUID", GetType(String)))
            .Columns.Add(New DataColumn("BrandID", GetType(Int32)))
            .Columns.Add(New DataColumn("InvoiceNumber", GetType(String)))
            .Columns.Add(New DataColumn("CustomerNumber", GetType(String)))
            .Columns.Add(New DataColumn("Quantity", GetType(Int32)))
            .Columns.Add(New DataColumn("IsTest", GetType(Int32)))
        End With


        Dim Row As DataRow = dt.NewRow

        ' The request type is sent as the enum's integer value, so both sides must number
        ' ServiceRequestType the same way.
        Row("RequestType") = CInt(QS.RequestType)
        Row("LicenseKey") = QS.JugglerKey.LicenseKey
        ' The salt key travels inside the encrypted row as well as being the encryption key for
        ' it.
        Row("SaltKey") = saltKey
        Row("CustomerGUID") = QS.CustomerGUID
        Row("SchemeGUID") = QS.SchemeGUID
        Row("BrandID") = QS.BrandID
        Row("InvoiceNumber") = QS.InvoiceNumber
        Row("CustomerNumber") = QS.CustomerNumber
        Row("Quantity") = QS.Quantity
        ' The test flag is sent as 1 or 0 because the column is Int32.
        Row("IsTest") = IIf(QS.IsTestRequest, 1, 0)

        dt.Rows.Add(Row)
        ds.Tables.Add(dt)


        ' The DataSet is serialized and encrypted with the combined salt key, and the resulting
        ' bytes become the POST body.
        Return Data.SerializeDataset(ds, True, saltKey)
    End Function


    Private Sub ResponseXML(QS As QueryString, licenseKey As String, licenseDate As DateTime, retObj As AutoprovSharedLibs.Licenser.RequestLicense)
        '
        ' Only return XML Response if no errors occured
        '
        If Not QS.QueryStringError = QueryString.Error.NotSet Then
            ResponseXML(QS)
            Exit Sub
        End If

        Dim xmlDocument As XmlDocument = XML.XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
        Dim Node1 As System.Xml.XmlNode
        Dim Node2 As System.Xml.XmlNode


        '
        ' Add LicenseKeys tag
        '
        Node1 = XML.XmlBuilder.XmlAppendNode(xmlDocument, xmlDocument.ChildNodes(1), "LicenseKeys", "")

        ' The time stamp has 14 digits: year, month, day, hour (24-hour clock), minute and second
        ' with no separators.
        XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
        XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "RequestType", System.Enum.GetName(GetType(Enums.ServiceRequestType), QS.RequestType))
        XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "TaskDone", retObj.TaskDone.ToString)
        XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "SchemeGUID", QS.SchemeGUID)
        XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "InvoiceNumber", QS.InvoiceNumber)
        XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "CustomerNumber", QS.CustomerNumber)
        XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "Firstname", QS.Firstname)
        XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "Lastname", QS.Lastname)
        XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "Company", QS.Company)
        XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "Quantity", QS.Quantity)
        XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "LicenseKey", licenseKey)
        XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "LicenseKeyFormated", AutoprovLibs.v1.JugglerLicenser.Formating.FormatCode(licenseKey))
        If QS.RequestType = Enums.ServiceRequestType.Terminate Then
            ' In this pattern the T is copied literally and the time parts are joined by hyphens,
            ' not colons.
            XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "DateOfTermination", Format(retObj.DateOfTermination, "yyyy-MM-ddTHH-mm-ss"))
        End If
        If QS.RequestType = Enums.ServiceRequestType.CancelTermination Then
            XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "DateOfCancelTermination", Format(retObj.DateOfCancelTermination, "yyyy-MM-ddTHH-mm-ss"))
        End If

        '
        ' Due to caching we have to fake some stuff here
        '
        If QS.RequestType = Enums.ServiceRequestType.CreateLicense Then
            Dim LicenseAPI As New AutoprovLibs.v2017.Cloud.Response_Licensing.License
            LicenseAPI.BrandID = QS.BrandID
            LicenseAPI.CustomerNumber = QS.CustomerNumber
            LicenseAPI.InvoiceNumber = QS.InvoiceNumber
            LicenseAPI.IsActive = True
            LicenseAPI.LicenseKey = licenseKey
            LicenseAPI.IsTrial = False
            LicenseAPI.LicenseDate = licenseDate
            LicenseAPI.ExpiryDays = 0
            LicenseAPI.ExpiryHours = 0
            LicenseAPI.ExpiryMinutes = 0
            LicenseAPI.MachineID = ""
            LicenseAPI.SchemeGUID = QS.SchemeGUID
            LicenseAPI.TrialRequestedOn = New Date(1899, 12, 31)
            LicenseAPI.ValidUntil = New Date(1899, 12, 31)
            LicenseAPI.Registered = True
            LicenseAPI.RegisteredPhones = 0
            LicenseAPI.NumberOfLicenses = QS.Quantity
            LicenseAPI.SDKLicensedFunctionality = AutoprovLibs.v2017.Cloud.Tools.GetSDKFunctionality(QS.SchemeGUID, False, False)
            LicenseAPI.ActionLicenseCheckSuccess = True

            Dim request As New AutoprovLibs.v2017.Cloud.IncomingParams.Licensing
            request.BrandID = QS.BrandID
            request.SchemeGUID = QS.SchemeGUID
            request.CustomerNumber = QS.CustomerNumber

            Dim xmlError As New List(Of AutoprovLibs.v2017.Cloud.Exception)
            Dim xmlLicense = AutoprovLibs.v2017.Cloud.Tools.BuildXML(Consts.g_GLOBAL_LOG, xmlError, AutoprovLibs.v2017.Cloud.Enums.RequestType.LicenseInformation, request, LicenseAPI)

            XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "SDKLicense", xmlLicense)
        End If

        ' For ResetLicense, the record has single-space key, customer and invoice values, is
        ' inactive and unregistered with zero licenses, and asks GetSDKFunctionality with both
        ' flags True.
        If QS.RequestType = Enums.ServiceRequestType.ResetLicense Then
            Dim LicenseAPI As New AutoprovLibs.v2017.Cloud.Response_Licensing.License
            LicenseAPI.BrandID = QS.BrandID
            LicenseAPI.CustomerNumber = " "
            LicenseAPI.InvoiceNumber = " "
            LicenseAPI.IsActive = False
            LicenseAPI.LicenseKey = " "
            LicenseAPI.IsTrial = False
            LicenseAPI.LicenseDate = New Date(1899, 12, 31)
            LicenseAPI.ExpiryDays = 0
            LicenseAPI.ExpiryHours = 0
            LicenseAPI.ExpiryMinutes = 0
            LicenseAPI.MachineID = ""
            LicenseAPI.SchemeGUID = QS.SchemeGUID
            LicenseAPI.TrialRequestedOn = New Date(1899, 12, 31)
            LicenseAPI.ValidUntil = New Date(1899, 12, 31)
            LicenseAPI.Registered = False
            LicenseAPI.RegisteredPhones = 0
            LicenseAPI.NumberOfLicenses = 0
            LicenseAPI.SDKLicensedFunctionality = AutoprovLibs.v2017.Cloud.Tools.GetSDKFunctionality(QS.SchemeGUID, True, True)
            LicenseAPI.ActionLicenseCheckSuccess = True

            Dim request As New AutoprovLibs.v2017.Cloud.IncomingParams.Licensing
            request.BrandID = QS.BrandID
            request.SchemeGUID = QS.SchemeGUID
            request.CustomerNumber = QS.CustomerNumber

            Dim xmlError As New List(Of AutoprovLibs.v2017.Cloud.Exception)
            Dim xmlLicense = AutoprovLibs.v2017.Cloud.Tools.BuildXML(Consts.g_GLOBAL_LOG, xmlError, AutoprovLibs.v2017.Cloud.Enums.RequestType.LicenseInformation, request, LicenseAPI)

            XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "SDKLicense", xmlLicense)
        End If


        '
        ' Add Exception Node
        '
        If Not retObj.Exception Is Nothing Then
            ' The Exception node appears only when the result carries an exception with a non-zero
            ' code; a code of 0 is treated as no exception.
            If retObj.Exception.ExceptionCode <> 0 Then
                Node2 = XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "Exception", "")

                XML.XmlBuilder.XmlAppendNode(xmlDocument, Node2, "ExceptionCode", retObj.Exception.ExceptionCode)
                XML.XmlBuilder.XmlAppendNode(xmlDocument, Node2, "ExceptionString", retObj.Exception.ExceptionString)
            End If
        End If


        '
        ' Add TestRequest Node
        '
        If QS.IsTestRequest Then
            XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "TestRequest", QS.IsTestRequest.ToString)
        End If


        '
        ' Write a log entry
        '
        Log.LicenseRequestInternal(xmlDocument)


        '
        ' Output XML
        '
        XML.XmlBuilder.XmlResponseToPage(xmlDocument, True)
    End Sub


    ''' <summary>
    ''' Writes an Errors document with a code and a readable message. The default message comes from
    ''' the enum name, with "__" turned into "-" and "_" into a space; for example, code 601 reads
    ''' "Found a previous request for these customer-invoice-profile in the database".
    ''' </summary>
    Private Sub ResponseXML(QS As QueryString)
        Dim xmlDocument As XmlDocument = XML.XmlBuilder.XmlInitXmlDoc("NinjaAutoprov")
        Dim Node1 As System.Xml.XmlNode


        '
        ' Hole den Fehlercode und -string
        '
        Dim errCode As Integer = QS.QueryStringError
        Dim errString As String = QS.QueryStringErrorString


        ' For a remote error the text is split on ";": field 1 replaces the code if it is numeric,
        ' and field 2 replaces the message. For example, "error;42;Key_not__found" gives code 42
        ' and the message "Key not-found". With fewer fields, the whole text is kept and only the
        ' underscores are replaced.
        If QS.QueryStringError = QueryString.Error.Remote_server_error_response Then
            Dim arrErr As String() = Split(QS.QueryStringErrorString, ";")

            If arrErr.Length > 1 Then
                If IsNumeric(arrErr(1)) Then
                    errCode = arrErr(1)
                End If
            End If

            If arrErr.Length > 2 Then
                errString = arrErr(2)
            End If

            ' "__" is replaced before "_", otherwise a double underscore would become two spaces
            ' instead of a hyphen.
            errString = Replace(errString, "__", "-")
            errString = Replace(errString, "_", " ")
        End If

        ' The enum name is used only when no explicit message was supplied, so a message set by
        ' the caller always takes precedence.
        If errString = "" Then
            errString = System.Enum.GetName(GetType(QueryString.Error), QS.QueryStringError)
            errString = Replace(errString, "__", "-")
            errString = Replace(errString, "_", " ")
        End If

        Node1 = XML.XmlBuilder.XmlAppendNode(xmlDocument, xmlDocument.ChildNodes(1), "Errors", "")

        '
        ' Fehler rückmelden
        '
        XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "TimeStamp", Format(Now, "yyyyMMddHHmmss"))
        ' For errors raised before the request type was parsed, RequestType has its default value,
        ' so this element shows that value's name.
        XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "RequestType", System.Enum.GetName(GetType(Enums.ServiceRequestType), QS.RequestType))
        XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "ErrorCode", errCode)
        XML.XmlBuilder.XmlAppendNode(xmlDocument, Node1, "ErrorString", errString)

        XML.XmlBuilder.XmlResponseToPage(xmlDocument, True)
    End Sub


End Class
