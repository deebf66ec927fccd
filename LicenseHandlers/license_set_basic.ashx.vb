Imports System.Web
Imports System.Web.Services
Imports System.ComponentModel
Imports AutoprovLibs.ServerLicense
Imports System.Web.Script.Serialization
Imports HelpersAutoprov
Imports HelpersLicensing_2015.structures
Imports HelpersObnorelPublic


''' <summary>
''' Acts only when the XMLLicense parameter is true. It then sends a response with a fixed
''' database-row-not-found status and the unregistration action type. When the parameter is false,
''' nothing is written to the response.
''' </summary>
Public Class license_set_basic
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim response = New HandlerResponse.ResponseSoftphoneAPI

        Dim license = CType(System.Web.HttpContext.Current.Application("AppVarName_License"), AutoprovLibs.ServerLicense.Lic)


        Dim urlParams As HelpersLicenseForm.RequestUrlParams = New HelpersLicenseForm.RequestUrlParams(System.Web.HttpContext.Current.Request, 1033)


        ' DoAction is built with the trial days floored at seven, as in the other handlers.
        Dim intTrialDays As Integer = Math.Max(urlParams.scheme.trialDays, 7)
        Dim handler As HelpersLicensing_2015.DoAction = New HelpersLicensing_2015.DoAction(intTrialDays)


        Dim NewKey As New AutoprovLibs.v1.KeysLicense.Autoprovisioning


        Dim ResponseStatus1 As HelpersAutoprov.Enums.ResponseStatus = Nothing
        Dim ErrorTxt = "" ' error text beim generiren
        ' The flag is read from the request's library parameters by its path; any value that
        ' ParamValueIsTrue rejects skips the response entirely.
        Dim XMLLicense As Boolean = urlParams.libParams.ParamValueIsTrue("\CompilerValue\License\ResponseMethod\XMLLicense")

        If XMLLicense Then
            ' LicID_Left is passed as an empty string here. The other handlers pass the request's
            ' value.
            Dim JuggleryKey As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey = NewKey.GetJugglerKey(urlParams.LicenseKey, urlParams.LicID, String.Empty, urlParams.PreviousLicID)
            ' The status is set to 79666 regardless of what GetJugglerKey returned.
            ResponseStatus1 = AutoprovLibs.Breath.ResponseStatus.Error_79666_DatabaseRowNotFound
            HelpersLicensing_2015.Response.DoResponse(ResponseStatus1, urlParams, True, JuggleryKey, AutoprovLibs.v2017.Cloud.Response_Licensing.License.ActionType.Unregistration, True, ErrorTxt)
        End If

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
