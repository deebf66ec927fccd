Partial Public Class licenseRequest

    Partial Private Class QueryString

        ''' <summary>
        ''' An error answer with its text. The callers set QueryStringError; left as it is, it reads
        ''' 1500, the remote server could not be reached (the WebException of RequestKeyFromServer).
        ''' </summary>
        Public Sub New(errorString As String)
            QueryStringError = [Error].Remote_server_not_accessible_500
            QueryStringErrorString = errorString
        End Sub

        ''' <summary>
        ''' Reads the shop request: SID (scheme), TYPE (request type), AID (key), CUNR, INVNR, QTY,
        ''' FIRSTNAME, LASTNAME, COMPANY (the texts BASE64 of UTF-8), DATEOFTERMINATION (yyyy-MM-dd),
        ''' PID (partner) and TEST=1. The first failing check sets QueryStringError.
        ''' customerGUID is the partner GUID of the server licence; saltKey is not needed here.
        ''' </summary>
        Public Sub New(customerGUID As String, saltKey As String, queryString As System.Collections.Specialized.NameValueCollection)
            JugglerKey = New AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey
            Me.CustomerGUID = customerGUID
            SchemeGUID = queryString("SID")
            PartnerID = queryString("PID")
            IsTestRequest = (queryString("TEST") = "1")
            GetRequestType(queryString("TYPE"))

            Dim isCreate As Boolean = (RequestType = Enums.ServiceRequestType.CreateLicense)
            ' Create, Increase and Decrease pass customer and invoice on; Create and Increase a quantity.
            Dim needsNumbers As Boolean = isCreate OrElse RequestType = Enums.ServiceRequestType.IncreaseLicense OrElse RequestType = Enums.ServiceRequestType.DecreaseLicense
            Dim needsQuantity As Boolean = isCreate OrElse RequestType = Enums.ServiceRequestType.IncreaseLicense

            If String.IsNullOrEmpty(SchemeGUID) Then
                QueryStringError = [Error].Scheme_GUID_is_empty_in_the_request_url_please_check_parameter_named_SID
            ElseIf String.IsNullOrEmpty(customerGUID) Then
                QueryStringError = [Error].Partner_GUID_not_found_or_empty_in_the_autoprovisioning_license
            ElseIf RequestType = Enums.ServiceRequestType.NoRequestTypeDefined Then
                QueryStringError = [Error].No_request_type_defined
            End If
            If QueryStringError <> [Error].NotSet Then Exit Sub

            If Not CheckProfile() Then Exit Sub

            If needsNumbers Then
                If Not ReadText(queryString("CUNR"), True, [Error].Customer_number_is_empty_in_the_request_url_please_check_parameter_named_CUNR, [Error].Cannot_decrypt_parameter_CUNR_please_use_BASE64_UTF8_encoding, CustomerNumber) Then Exit Sub
                If Not ReadText(queryString("INVNR"), True, [Error].Invoice_number_is_empty_in_the_request_url_please_check_parameter_named_INVNR, [Error].Cannot_decrypt_parameter_INVNR_please_use_BASE64_UTF8_encoding, InvoiceNumber) Then Exit Sub
            End If

            If needsQuantity AndAlso Not (Integer.TryParse(queryString("QTY"), Quantity) AndAlso Quantity > 0) Then
                QueryStringError = [Error].Quantity_is_empty_or_not_in_the_correct_format_in_the_request_url_please_check_parameter_named_QTY
                Exit Sub
            End If

            If isCreate Then
                If Not ReadText(queryString("FIRSTNAME"), False, [Error].NotSet, [Error].Cannot_decrypt_parameter_FIRSTNAME_please_use_BASE64_UTF8_encoding, Firstname) Then Exit Sub
                If Not ReadText(queryString("LASTNAME"), False, [Error].NotSet, [Error].Cannot_decrypt_parameter_LASTNAME_please_use_BASE64_UTF8_encoding, Lastname) Then Exit Sub
                If Not ReadText(queryString("COMPANY"), False, [Error].NotSet, [Error].Cannot_decrypt_parameter_COMPANY_please_use_BASE64_UTF8_encoding, Company) Then Exit Sub

                If Queries2.ShopLicenses.HasRequest(SchemeGUID, CustomerNumber, InvoiceNumber) Then
                    QueryStringError = [Error].Found_a_previous_request_for_these_customer__invoice__profile_in_the_database
                End If
                Exit Sub
            End If

            If Not ReadKey(queryString("AID")) Then Exit Sub

            If RequestType = Enums.ServiceRequestType.Terminate Then
                If Not Date.TryParseExact(queryString("DATEOFTERMINATION"), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, DateOfTermination) Then
                    QueryStringError = [Error].DateOfTermination_is_empty_or_not_in_the_correct_format_in_the_request_url_please_check_parameter_named_DATEOFTERMINATION
                ElseIf DateOfTermination < Today Then
                    QueryStringError = [Error].DateOfTermination_cannot_be_in_the_past
                End If
            End If
        End Sub

        ''' <summary>The scheme's profile must exist, be active, not a brand and not expired; BrandID is its \Brand\BrandID.</summary>
        Private Function CheckProfile() As Boolean
            Dim profile = HelpersAutoprov.Profiles.GetProfile(SchemeGUID)
            If profile Is Nothing Then
                QueryStringError = [Error].Profile_not_found
            ElseIf Not profile.Scheme.active Then
                QueryStringError = [Error].Profile_is_not_active
            ElseIf profile.Scheme.isBrand Then
                QueryStringError = [Error].Profile_is_flagged_as_brand
            ElseIf profile.Scheme.validUntil.Year > 1899 AndAlso profile.Scheme.validUntil < Today Then
                QueryStringError = [Error].Profile_validation_date_expired
            ElseIf Not Integer.TryParse(HelpersAutoprov.PhoneParams.GetAprParamValue(profile.AprParams, "\Brand\BrandID"), BrandID) OrElse BrandID = 0 Then
                QueryStringError = [Error].Brand_ID_is_0_or_not_defined
            End If
            Return QueryStringError = [Error].NotSet
        End Function

        ''' <summary>Decodes a BASE64 UTF-8 parameter into value; an empty one fails with emptyError when required.</summary>
        Private Function ReadText(text As String, required As Boolean, emptyError As [Error], decodeError As [Error], ByRef value As String) As Boolean
            value = ""
            If String.IsNullOrEmpty(text) Then
                If required Then QueryStringError = emptyError
                Return Not required
            End If
            Try
                ' The query string has turned "+" into spaces.
                value = HelpersObnorelPublic.Common.Base64Decode(text.Replace(" ", "+"), HelpersObnorelPublic.Common.Base64Coding.UTF8)
                Return True
            Catch ex As FormatException
                QueryStringError = decodeError
                Return False
            End Try
        End Function

        ''' <summary>Looks the key up: it must exist, belong to the scheme and not be deleted.</summary>
        Private Function ReadKey(licenseKey As String) As Boolean
            If String.IsNullOrEmpty(licenseKey) Then
                QueryStringError = [Error].License_key_is_empty_in_the_request_url_please_check_parameter_named_AID
                Return False
            End If
            JugglerKey = New AutoprovLibs.v1.KeysLicense.Autoprovisioning().GetJugglerKey(licenseKey, "", "", "")
            If JugglerKey.LicenseKey = "" Then
                QueryStringError = [Error].License_key_cannot_be_found_in_the_database
            ElseIf JugglerKey.SchemeGUID <> SchemeGUID Then
                QueryStringError = [Error].No_matching_between_license_key_and_request_scheme_GUID
            ElseIf JugglerKey.Deleted Then
                QueryStringError = [Error].License_key_has_already_been_deleted
            End If
            Return QueryStringError = [Error].NotSet
        End Function

    End Class

End Class
