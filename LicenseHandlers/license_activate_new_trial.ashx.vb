Imports System.Web
Imports System.Web.Services
Imports System.ComponentModel
Imports AutoprovLibs.ServerLicense
Imports System.Web.Script.Serialization
Imports HelpersAutoprov
Imports HelpersLicensing_2015.structures
Imports HelpersObnorelPublic

''' <summary>
''' HTTP handler that creates a one-seat trial licence for a device that holds none. It answers
''' either with licence XML or with a generated key payload, depending on the profile's XMLLicense
''' parameter.
''' </summary>
Public Class license_activate_new_trial
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' An exception is logged and ends the request without any DoResponse call.
    ''' </summary>
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Try
            Dim response = New HandlerResponse.ResponseSoftphoneAPI

            Dim ScriptSerializer1 As New System.Web.Script.Serialization.JavaScriptSerializer()
            Dim ResponseStatus1 As HelpersAutoprov.Enums.ResponseStatus = Nothing
            Dim ResponsePList As Byte() = Nothing ' array für die bytes
            Dim ErrorTxt = "" ' error text beim generiren
            Dim ninjakey As New AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey
            ' The server licence from application state. It supplies the customer GUID and the
            ' UseInternRequest setting used when saving.
            Dim license = CType(System.Web.HttpContext.Current.Application("AppVarName_License"), AutoprovLibs.ServerLicense.Lic)

            Dim urlParams As HelpersLicenseForm.RequestUrlParams = New HelpersLicenseForm.RequestUrlParams(System.Web.HttpContext.Current.Request, 1033)
            Dim XMLLicense As Boolean = urlParams.libParams.ParamValueIsTrue("\CompilerValue\License\ResponseMethod\XMLLicense")

            ' The trial length has a floor of 7 days: a scheme with 3 trial days gets 7, and one
            ' with 14 gets 14.
            Dim intTrialDays As Integer = Math.Max(urlParams.scheme.trialDays, 7)
            Dim handler As HelpersLicensing_2015.DoAction = New HelpersLicensing_2015.DoAction(intTrialDays)

            ' A device that already holds a licence for this scheme gets the already-activated
            ' status and no new key.
            If handler.HasBrandLicense(urlParams.scheme.GUID, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID) Then
                ' The Device is already registered
                ResponseStatus1 = AutoprovLibs.Breath.ResponseStatus.Error_72281_SoftwareTypeAlreadyActivated

            Else

                Dim InvoiceNumber As String = String.Empty
                ' The optional form_data JSON supplies the customer number. If it is missing or
                ' blank, the name is TRIAL_ followed by the time as yyMMddHHmm and 4 random
                ' upper-case alphanumeric characters.
                Dim SerializedForm As String = context.Request.QueryString("form_data") ' from ajaxform
                If Not SerializedForm Is Nothing Then
                    Dim Register_Phone As HandlerRequest.RegisterPhone = ScriptSerializer1.Deserialize(Of HandlerRequest.RegisterPhone)(SerializedForm)
                    If Not Register_Phone Is Nothing Then
                        InvoiceNumber = Trim(Register_Phone.CustomerNumber)
                    End If
                End If
                If String.IsNullOrEmpty(InvoiceNumber) Then
                    InvoiceNumber = $"TRIAL_{Now:yyMMddHHmm}{Common.GetRandomString(4, HelpersObnorelPublic.Enums.RamdomType.AlphaNumericUpper)}"
                End If

                'Ermittelt ob es eine Konsumer oder Enterprise-Linzenz werden soll (100-599 wäre Konsumer, sonst Enterprise)
                Dim Consumer = (urlParams.BrandID >= 100 And urlParams.BrandID < 600)
                ' The invoice number is reused as customer number and as both names; the company
                ' stays empty.
                Dim CustomerNumber = InvoiceNumber
                Dim Firstname = InvoiceNumber
                Dim Lastname = InvoiceNumber
                Dim Company = ""
                Dim NewLicenseKey = handler.GenerateLicenseKey(Consumer, Now, True)
                Dim ValidUntil As Date = Now.AddDays(intTrialDays)
                ' insert trial license
                Dim saved = Queries2.NinjaLicensing.SaveLicense(license.Licensing.UseInternRequest, license.customerGUID, "", "", "", InvoiceNumber, CustomerNumber, urlParams.scheme.GUID, urlParams.BrandID, Now(), NewLicenseKey, 1, 1, True, Now(), ValidUntil, Firstname, Lastname, Company)
                If saved Then

                    ' XML mode builds the key record in memory as an active test key with one seat
                    ' and registers the phone on it. The answer then carries this record.
                    If XMLLicense Then
                        Dim newKey As New AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey
                        With newKey
                            .LicenseDate = Now
                            .BrandID = urlParams.BrandID

                            .SchemeGUID = urlParams.SchemeGUID
                            .LicenseKey = NewLicenseKey
                            .CustomerNumber = CustomerNumber
                            .InvoiceNumber = InvoiceNumber
                            .Firstname = Firstname
                            .Lastname = Lastname
                            .Company = Company
                            .ValidUntil = ValidUntil
                            .IsActive = True
                            .IsTestKey = True
                            .RequestedOn = Now
                            .LicenseCounter = 1
                            .LicenseCounterOrig = 1
                            .Factor = 1
                            .CreatedDate = Now
                        End With
                        ninjakey = newKey
                        If handler.RegisterPhone(ninjakey, urlParams.LicID) Then
                            ResponseStatus1 = AutoprovLibs.Breath.ResponseStatus.RegistrationSuccess
                        End If
                    Else
                        ' Key mode fills ResponsePList, ResponseStatus1 and ErrorTxt by reference.
                        ' Only a non-empty payload with no error text registers the phone;
                        ' otherwise the key just saved is removed again.
                        handler.GenerateKeyAPR(NewLicenseKey, Now(), RegUnregReason.Registration, False, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID, ResponseStatus1, ResponsePList, ErrorTxt)
                        If ErrorTxt = "" And Not ResponsePList Is Nothing AndAlso ResponsePList.Length > 0 Then
                            handler.RegisterPhone("", NewLicenseKey, urlParams.LicID, True)
                        Else
                            Queries2.NinjaLicensing.RemoveNewGeneratedLicenseKey(NewLicenseKey)
                        End If
                    End If
                Else

                    ' The save failed, so no key exists and the creation failure is reported.
                    ResponseStatus1 = AutoprovLibs.Breath.ResponseStatus.Error_72307_CreateApiServiceLicenseCodeFailed
                End If


            End If


            ' In XML mode, ninjakey is still the empty record when the device was already licensed
            ' or the save failed.
            If XMLLicense Then
                HelpersLicenseForm.SET_UriReplaced(urlParams, ninjakey.LicenseKey, ninjakey.CustomerNumber)

                HelpersLicensing_2015.Response.DoResponse(ResponseStatus1, urlParams, False, ninjakey, AutoprovLibs.v2017.Cloud.Response_Licensing.License.ActionType.Registration, True, ErrorTxt)
            Else

                ' Key mode answers with the payload and session ID; the last flag is true when the
                ' request came from the licence splash window.
                HelpersLicensing_2015.Response.DoResponse(ResponseStatus1, ResponsePList, urlParams.SessionID, urlParams.Window = HelpersLicenseForm.ParentWindow.TfrmLicenseSplash, ErrorTxt)
            End If

        Catch ex As Exception

            Dim ExMsg = "Try/catch error on license_register_phone.ashx"

            Dim ExNew As New Exception(ExMsg, ex)
            Log.LicenseSDK(ExNew)
        End Try

    End Sub


    ''' <summary>
    ''' False, so ASP.NET does not reuse this handler instance for another request.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
