Namespace HelpersAutoprov

    Public Class Services

        ''' <summary>
        ''' The URL of a service of another autoprovisioning server:
        ''' "{serverURL}services.aspx?service={type}&amp;requestid={requestID}&amp;server_guid={serverGUID}",
        ''' followed by "&amp;" and additionalQuery when that is given. serverURL ends with "/".
        ''' </summary>
        Public Shared Function BuildServiceURL(serverURL As String, serviceType As AutoprovSharedLibs.Enums.Services.ServiceType, requestID As String, serverGUID As String, additionalQuery As String) As String
            Dim url As String = String.Format("{0}services.aspx?service={1}&requestid={2}&server_guid={3}",
                                              serverURL,
                                              [Enum].GetName(GetType(AutoprovSharedLibs.Enums.Services.ServiceType), serviceType),
                                              HttpUtility.UrlEncode(requestID),
                                              HttpUtility.UrlEncode(serverGUID))
            If Not String.IsNullOrEmpty(additionalQuery) Then url &= "&" & additionalQuery
            Return url
        End Function

    End Class

End Namespace
