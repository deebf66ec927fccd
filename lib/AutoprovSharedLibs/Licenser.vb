Namespace AutoprovSharedLibs.Licenser

    ''' <summary>The answer to a shop licence request, from the local database or the remote licensing server.</summary>
    <Serializable>
    Public Class RequestLicense
        ''' <summary>The key; a text starting with "error" is the server's refusal.</summary>
        Public Property LicenseKey As String = ""
        Public Property TaskDone As Boolean
        Public Property DateOfTermination As Date
        Public Property DateOfCancelTermination As Date
        Public Property Exception As RequestLicenseException
    End Class

    <Serializable>
    Public Class RequestLicenseException
        Public Property ExceptionCode As Integer
        Public Property ExceptionString As String
    End Class

End Namespace
