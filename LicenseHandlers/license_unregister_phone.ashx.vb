Imports System.Web
Imports System.Web.Services
Imports System.ComponentModel
Imports AutoprovLibs.ServerLicense
Imports System.Web.Script.Serialization
Imports HelpersAutoprov
Imports HelpersLicensing_2015.structures
Imports HelpersObnorelPublic
Imports AutoprovLibs.v1.JugglerLicenser

Public Class license_unregister_phone
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Try
            Dim response = New HandlerResponse.ResponseSoftphoneAPI

            Dim ScriptSerializer1 As New System.Web.Script.Serialization.JavaScriptSerializer()

            ' The form fields arrive as a JSON string in the form_data query parameter and are
            ' deserialized into a RegisterPhone object.
            Dim SerializedForm As String = context.Request.QueryString("form_data") ' from ajaxform
            Dim Register_Phone = ScriptSerializer1.Deserialize(Of HandlerRequest.RegisterPhone)(SerializedForm)
            Register_Phone.CustomerNumber = Trim(Register_Phone.CustomerNumber)
            ' A leading "7107-" is removed once. For example, "7107-12345" becomes "12345", and a
            ' number without the prefix is left as it is.
            If Register_Phone.CustomerNumber > "" AndAlso Register_Phone.CustomerNumber.StartsWith("7107-") Then
                Dim clientNr As String = Replace(Register_Phone.CustomerNumber, "7107-", "", 1, 1)
                Register_Phone.CustomerNumber = clientNr
            End If
            Register_Phone.LicenseKey = GetClearCode(Register_Phone.LicenseKey)

            Dim license = CType(System.Web.HttpContext.Current.Application("AppVarName_License"), AutoprovLibs.ServerLicense.Lic)


            Dim urlParams As HelpersLicenseForm.RequestUrlParams = New HelpersLicenseForm.RequestUrlParams(System.Web.HttpContext.Current.Request, 1033)
            Dim XMLLicense As Boolean = urlParams.libParams.ParamValueIsTrue("\CompilerValue\License\ResponseMethod\XMLLicense")
            Dim ResponseStatus1 As HelpersAutoprov.Enums.ResponseStatus = Nothing
            Dim ResponsePList As Byte() = Nothing ' array für die bytes
            Dim ErrorTxt = "" ' error text beim generiren

            ' Both the key and LicID must be non-empty. VB string comparison treats Nothing as an
            ' empty string, so a missing value also goes to the else branch. That branch answers
            ' with ResponseStatus1 still at its default and the language code.
            If Register_Phone.LicenseKey > "" And urlParams.LicID > "" Then

                ' The cleaned key is kept here because Register_Phone.LicenseKey may be
                ' overwritten with a placeholder below. UnregisterPhone still receives the real
                ' key.
                Dim ninjaKey = Register_Phone.LicenseKey
                Dim intTrialDays As Integer = Math.Max(urlParams.scheme.trialDays, 7)
                Dim handler As HelpersLicensing_2015.DoAction = New HelpersLicensing_2015.DoAction(intTrialDays)

                If XMLLicense Then

                    Dim NewKey As New AutoprovLibs.v1.KeysLicense.Autoprovisioning


                    ' In XML mode, the key is resolved from the license key and all three device
                    ' IDs, and the phone is unregistered with that key object.
                    Dim JuggleryKey As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = NewKey.GetJugglerKey(Register_Phone.LicenseKey, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID)
                    HelpersAutoprov.Log.LicenseSDK($"UnregisterPhone XXX {JuggleryKey.GUID} {urlParams.LicID}")
                    ResponseStatus1 = handler.UnregisterPhone(JuggleryKey, urlParams.LicID)
                    HelpersLicensing_2015.Response.DoResponse(ResponseStatus1, urlParams, True, JuggleryKey, AutoprovLibs.v2017.Cloud.Response_Licensing.License.ActionType.Unregistration, False, ErrorTxt)

                Else
                    Dim Isbreath As New AutoprovLibs.v3.Calranex
                    ' VB's Or and And do not short-circuit, so the scheme lookup runs even when
                    ' the BrandID already matches 12 or 652. A match on either BrandID, or a
                    ' scheme of SoftwareType 11, makes the demo payload use zero placeholders for
                    ' the customer number and key.
                    If urlParams.BrandID = 12 Or urlParams.BrandID = 652 Or Not Isbreath.Schemes.Find(Function(x) x.GUID = urlParams.scheme.GUID And x.SoftwareType = 11) Is Nothing Then
                        Register_Phone.CustomerNumber = "00000000"
                        Register_Phone.LicenseKey = "00000000000000000000"
                    End If
                    HelpersLicensing_2015.GenarateDemoAPR(context.Request.PhysicalApplicationPath, Register_Phone.CustomerNumber, Register_Phone.LicenseKey, urlParams.BrandID, urlParams.scheme.GUID, license.autoprovURL, urlParams.schemeParams, ResponsePList, ErrorTxt)
                    ' The phone is only unregistered after the demo payload was produced without
                    ' error. Otherwise ResponseStatus1 keeps its default value and the error text
                    ' goes into the response.
                    If String.IsNullOrEmpty(ErrorTxt) And Not ResponsePList Is Nothing AndAlso ResponsePList.Length > 0 Then
                        ResponseStatus1 = handler.UnregisterPhone(ninjaKey, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID)

                    End If
                    HelpersLicensing_2015.Response.DoResponse(ResponseStatus1, ResponsePList, urlParams.SessionID, True, ErrorTxt)
                End If
            Else
                HelpersLicensing_2015.Response.DoResponse(ResponseStatus1, urlParams.LangCode)
            End If

        Catch ex As Exception

            ' Any exception is wrapped with this message and logged. The catch block writes
            ' nothing to the response.
            Dim ExMsg = "Try/catch error on license_register_phone.ashx"

            Dim ExNew As New Exception(ExMsg, ex)
            Log.LicenseSDK(ExNew)

        End Try

    End Sub


    ''' <summary>
    ''' Returning False makes ASP.NET create a new handler instance for each request.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
