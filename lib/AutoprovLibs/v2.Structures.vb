Namespace AutoprovLibs.v2.Structures

    ''' <summary>A scheme (profile) with its parameters as HelpersAutoprov.Profiles hands it out.</summary>
    Public Class AutoprovProfile
        Public Property Scheme As New DB.Scheme
        Public Property AprParams As New List(Of HelpersAutoprov.PhoneParams.AprParam)
        Public Property LibParams As New AutoprovLibs.v2.libParams
    End Class

    ''' <summary>Global configuration, read by v2.Config.GetConfig from App_Data/config.xml.</summary>
    Public Class Config
        Public Property DbBackupMaxCount As Integer = 10
        Public Property Logging As New List(Of LogType)
        Public Property ServerSyncs As New List(Of ServerSync)

        ''' <summary>A log type that is switched on; Type "99" is the global log.</summary>
        Public Class LogType
            Public Property Type As String = ""
        End Class

        Public Class ServerSync
            Public Property Type As AutoprovLibs.v2.Config.Enums.ServerSyncType
            Public Property IsBgTask As Boolean
            Public Property BgTaskTimerInMinutes As Integer
            Public Property SaveXmlResults As Boolean
            Public Property XmlResultsFolder As String = ""
        End Class

        Public Class Enums
            Public Enum InteractionType
                Count_Device_MAC_Offset = 0
                PollRequest_Device_MAC_Offset = 1
                ConfigRefreshRequest__Device_named_MAC_RI = 2
                ProvisioningRequest__Device_Identifier_MAC = 3
            End Enum
        End Class
    End Class

End Namespace

Namespace AutoprovLibs.v2.Structures.DB

    Public Class Scheme
        Public Property GUID As String = ""
        Public Property active As Boolean
        Public Property isBrand As Boolean
        Public Property trialDays As Integer
        ''' <summary>Year 1899 means no expiry.</summary>
        Public Property validUntil As Date = New Date(1899, 12, 31)
        Public Property SoftwareType As Integer
    End Class

    ''' <summary>A row of the licence codes table (one licence key).</summary>
    Public Class ninja_keys_license_codes
        Public Property GUID As String = ""
        Public Property CustomerGUID As String = ""
        Public Property LicenseKey As String = ""
        Public Property SchemeGUID As String = ""
        Public Property BrandID As Integer
        Public Property ShopArticleGUID As String = ""
        Public Property InvoiceNumber As String = ""
        Public Property CustomerNumber As String = ""
        Public Property Firstname As String = ""
        Public Property Lastname As String = ""
        Public Property Company As String = ""
        Public Property LicenseDate As Date
        Public Property RequestedOn As Date
        Public Property ValidUntil As Date
        Public Property LicenseCounter As Integer
        Public Property LicenseCounterOrig As Integer
        Public Property Factor As Integer
        Public Property IsActive As Boolean
        Public Property IsTestKey As Boolean
        Public Property Deleted As Boolean
        Public Property CreatedDate As Date
    End Class

    ''' <summary>The hosts allowed to call the shop API for a scheme.</summary>
    Public Class ninja_keys_license_API_IP_restrictions
        Public Property SchemeGUID As String = ""
        ''' <summary>IP addresses or host names.</summary>
        Public Property IPs As New List(Of String)
    End Class

End Namespace

Namespace AutoprovLibs.v2.Structures.Application

    ''' <summary>A recent request, kept to throttle repeated polls.</summary>
    Public Class HttpIncomingRequest
        Public Property timestamp As Long
        Public Property pathAndQuery As String
    End Class

    Public Class Token
        Public Property token As String
        Public Property timestamp As Long
    End Class

End Namespace

Namespace AutoprovLibs.v2.Structures.Sync

    ''' <summary>One entry of a server-to-server licence sync result.</summary>
    Public Class SyncResult
    End Class

End Namespace
