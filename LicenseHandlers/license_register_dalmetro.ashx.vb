Imports System.Web
Imports System.Web.Services
Imports System.ComponentModel
Imports AutoprovLibs.ServerLicense
Imports System.Web.Script.Serialization
Imports HelpersAutoprov
Imports HelpersLicensing_2015.structures
Imports HelpersObnorelPublic

Public Class license_register_dalmetro
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim response = New HandlerResponse.ResponseSoftphoneAPI

        Dim ScriptSerializer1 As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim ResponseStatus1 As HelpersAutoprov.Enums.ResponseStatus = Nothing
        Dim ResponsePList As Byte() = Nothing ' array für die bytes
        Dim ErrorTxt = "" ' error text beim generiren

        Dim license = CType(System.Web.HttpContext.Current.Application("AppVarName_License"), AutoprovLibs.ServerLicense.Lic)


        Dim urlParams As HelpersLicenseForm.RequestUrlParams = New HelpersLicenseForm.RequestUrlParams(System.Web.HttpContext.Current.Request, 1033)


        Dim intTrialDays As Integer = Math.Max(urlParams.scheme.trialDays, 7)
        Dim handler = New HelpersLicensing_2015.DoAction(intTrialDays)

        ' When the request brings no key, the key already tied to this scheme and device is
        ' fetched first. A new key is only created if that lookup also comes back empty.
        If urlParams.LicenseKey = "" Then urlParams.LicenseKey = handler.GetExistingLicenseKey(urlParams.scheme.GUID, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID)

        ' Both branches pass the same fixed end of validity to GenerateKeyAPR.
        Dim validUntil As DateTime = New Date(2099, 12, 31, 23, 59, 59)

        If urlParams.LicenseKey = "" Then
            ' The consumer flag is true for BrandID 100 through 599. For example, 100 and 599 give
            ' True, while 99 and 600 give False.
            Dim Consumer = (urlParams.BrandID >= 100 And urlParams.BrandID < 600)
            ' The timestamp has ten digits: two-digit year, month, day, hour and minute. It makes
            ' the generated customer and invoice numbers differ from minute to minute, and the
            ' GUID suffix separates numbers made within the same minute.
            Dim Timestamp = Format(Now(), "yyMMddHHmm")
            Dim CustomerNumber = $"4160261_{Timestamp}{Common.NewGUID(4).ToUpper}"
            Dim InvoiceNumber = $"4160261_{Timestamp}{Common.NewGUID(4).ToUpper}"
            ' The generated first and last names are placeholders. Each one is the fixed prefix
            ' plus a Common.NewGUID(10) value, uppercased. The interpolated empty string adds
            ' nothing.
            Dim Firstname = $"4160261_{""}{Common.NewGUID(10).ToUpper}"
            Dim Lastname = $"4160261_{""}{Common.NewGUID(10).ToUpper}"
            Dim Company = ""
            Dim NewLicenseKey = handler.GenerateLicenseKey(Consumer, Now, False)
            Dim expired As DateTime = New Date(1899, 12, 31)
            ' The new key is stored through SaveLicense before any payload is generated. If
            ' SaveLicense returns False, the status becomes 72307, no payload is made and no phone
            ' is registered.
            Dim saved = Queries2.NinjaLicensing.SaveLicense(license.Licensing.UseInternRequest, license.customerGUID, "", "", "", CustomerNumber, InvoiceNumber, urlParams.scheme.GUID, urlParams.BrandID, Now(), NewLicenseKey, 1, 1, False, Now(), expired, Firstname, Lastname, Company)

            If saved Then
                ' After this call, ResponseStatus1, ResponsePList and ErrorTxt are read as the
                ' outcome of generation. They decide whether registration goes ahead and what the
                ' JSON response contains.
                handler.GenerateKeyAPR(NewLicenseKey, validUntil, RegUnregReason.Troubleshooting_Registration, False, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID, ResponseStatus1, ResponsePList, ErrorTxt)
                ' Success here needs both empty error text and a non-empty payload. On any other
                ' outcome, the key saved just above is passed to RemoveNewGeneratedLicenseKey, and
                ' the phone is not registered.
                If ErrorTxt = "" And Not ResponsePList Is Nothing AndAlso ResponsePList.Length > 0 Then
                    handler.RegisterPhone("", NewLicenseKey, urlParams.LicID, True)
                Else
                    Queries2.NinjaLicensing.RemoveNewGeneratedLicenseKey(NewLicenseKey)
                End If
            Else
                ResponseStatus1 = AutoprovLibs.Breath.ResponseStatus.Error_72307_CreateApiServiceLicenseCodeFailed
            End If
        Else
            ' An existing key goes through the same validity and active checks as the status
            ' handler before a payload is generated for it.
            Dim jugglerkey = handler.GetActivationKey(urlParams.LicenseKey, urlParams.scheme.GUID, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID)
            If jugglerkey.LicenseKey = "" Then
                ResponseStatus1 = AutoprovLibs.Breath.ResponseStatus.Error_72279_ActivationKeyInvalid
            ElseIf jugglerkey.IsActive = False Then
                ResponseStatus1 = AutoprovLibs.Breath.ResponseStatus.Error_73031_ActivationKeyIsDeactivat
            Else


                handler.GenerateKeyAPR(jugglerkey.LicenseKey, validUntil, RegUnregReason.Troubleshooting_Registration, False, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID, ResponseStatus1, ResponsePList, ErrorTxt)
                If ErrorTxt = "" And Not ResponsePList Is Nothing AndAlso ResponsePList.Length > 0 Then

                    ' The phone is registered only after a payload was produced without error
                    ' text. A failed generation leaves the status and error text from
                    ' GenerateKeyAPR in the response.
                    handler.RegisterPhone(jugglerkey, urlParams.LicID)
                End If
            End If
        End If

        ' The error text and status are always copied into the response. The key and SoftphoneAPI
        ' fields are only filled when payload bytes exist.
        response.Error = ErrorTxt
        response.ResponseStatus = ResponseStatus1
        response.ResponseStatusString = System.Enum.GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), ResponseStatus1)

        If Not (ResponsePList Is Nothing) AndAlso ResponsePList.Length > 0 Then
            ' The payload bytes are sent as one Base64 string without line breaks, so they fit in
            ' a single JSON string value.
            response.LicenseKey = System.Convert.ToBase64String(ResponsePList, Base64FormattingOptions.None)
            response.SoftphoneAPI = HelpersLicensing_2015.BuildXmlSoftphoneApi(urlParams.SessionID, HelpersLicenseForm.SoftphoneApiResponses.ImportLicense, True, True)
        End If

        json.ResponseJSonObject(response)

    End Sub


    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
