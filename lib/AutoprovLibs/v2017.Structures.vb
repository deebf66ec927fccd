Namespace AutoprovLibs.v2017.Structures.MasterXLicenseCheck

    ''' <summary>Asks the maker's master licence server about this customer's licence.</summary>
    Public Class MasterRequest
        Public Property CustomerGUID As String
    End Class

    Public Class MasterResponse
        Public Property CustomerGUID As String
        Public Property CustomerEntryFound As Boolean
        Public Property Enabled As Boolean
    End Class

End Namespace
