Imports System.Web
Imports System.Web.Services
Imports System.ComponentModel
Imports AutoprovLibs.ServerLicense
Imports System.Web.Script.Serialization
Imports HelpersAutoprov
Imports HelpersLicensing_2015.structures
Imports HelpersObnorelPublic


Public Class license_dalmetro_get_status
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' Exactly one of four statuses is chosen, by the first check that fails. An empty key from the
    ''' lookup gives "invalid". An inactive key gives "deactivated". A phone status other than ok
    ''' gives "not registered". Otherwise the status is success.
    ''' </summary>
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim response = New HandlerResponse.ResponseSoftphoneAPI

        Dim ScriptSerializer1 As New System.Web.Script.Serialization.JavaScriptSerializer()
        Dim ResponseStatus1 As HelpersAutoprov.Enums.ResponseStatus = Nothing

        Dim license = CType(System.Web.HttpContext.Current.Application("AppVarName_License"), AutoprovLibs.ServerLicense.Lic)


        Dim urlParams As HelpersLicenseForm.RequestUrlParams = New HelpersLicenseForm.RequestUrlParams(System.Web.HttpContext.Current.Request, 1033)


        ' The scheme's trial days have a floor of seven: a scheme value of 3 becomes 7, and 30
        ' stays 30. DoAction is built with this value.
        Dim intTrialDays As Integer = Math.Max(urlParams.scheme.trialDays, 7)
        Dim handler = New HelpersLicensing_2015.DoAction(intTrialDays)

        ' The key is looked up from the request's license key, scheme GUID and the three device
        ' IDs. The returned LicenseKey and IsActive fields decide the first two failure cases.
        Dim jugglerkey = handler.GetActivationKey(urlParams.LicenseKey, urlParams.scheme.GUID, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID)
        If jugglerkey.LicenseKey = "" Then
            ResponseStatus1 = AutoprovLibs.Breath.ResponseStatus.Error_72279_ActivationKeyInvalid
        ElseIf jugglerkey.IsActive = False Then
            ResponseStatus1 = AutoprovLibs.Breath.ResponseStatus.Error_73031_ActivationKeyIsDeactivat
        Else
            ' Handle Registration State
            Dim RegistationState As HelpersAutoprov.Enums.PhoneStatus = HelpersAutoprov.LICID.GetPhoneStatus(jugglerkey, urlParams.LicID, urlParams.LicID_Left, urlParams.PreviousLicID, False)
            If RegistationState <> HelpersAutoprov.Enums.PhoneStatus.ok Then
                ResponseStatus1 = AutoprovLibs.Breath.ResponseStatus.Error_79501_NotRegistered
            Else
                ResponseStatus1 = AutoprovLibs.Breath.ResponseStatus.Success_75001_DoStatusRegisteredSuccess
            End If
        End If

        response.ResponseStatus = ResponseStatus1
        ' The status name is looked up in HelpersAutoprov.Enums.ResponseStatus. This lets the JSON
        ' carry both the numeric status and its readable name.
        response.ResponseStatusString = System.Enum.GetName(GetType(HelpersAutoprov.Enums.ResponseStatus), ResponseStatus1)

        ' The response carries no license payload, only the status fields.
        json.ResponseJSonObject(response)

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
