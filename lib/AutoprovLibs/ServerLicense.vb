Imports System.IO
Imports System.Xml.Serialization

Namespace AutoprovLibs.ServerLicense

    ''' <summary>
    ''' This server's own licence from its maker, stored as plain XML in App_Data/license.xml.
    ''' </summary>
    Public Class Lic
        Public Property customerGUID As String = ""
        Public Property saltKey As String = ""
        Public Property serverGUID As String = ""
        Public Property serverType As Enums.ServerType = Enums.ServerType.Primary
        Public Property autoprovURL As String = ""
        Public Property enableFallback As Boolean
        Public Property fallbackAutoprovURL As String = ""
        ''' <summary>Set when the master licence online check fails or refuses.</summary>
        Public Property forceIsDemo As Boolean
        Public Property PrimaryServers As New List(Of LicPrimaryServer)
        Public Property Licensing As New LicLicensing
        Public Property MasterLicenseOnlineCheck As New LicMasterLicenseOnlineCheck
        Public Property MasterSync As New LicMasterSync
        ''' <summary>Schemes whose keys are reported without a licence date check.</summary>
        Public Property skipLicenseDateCheck As New List(Of LicSkipLicenseDateCheck)
    End Class

    ''' <summary>The licensing module that was bought.</summary>
    Public Class LicLicensing
        Public Property Enabled As Boolean
        ''' <summary>True: keys are issued from the local database; False: from the remote licensing server.</summary>
        Public Property UseInternRequest As Boolean
        ''' <summary>Remote licensing server address; it must already carry a query string.</summary>
        Public Property RequestURL As String = ""
    End Class

    Public Class LicPrimaryServer
        Public Property ServerGUID As String = ""
        Public Property AutoprovURL As String = ""
    End Class

    Public Class LicMasterLicenseOnlineCheck
        Public Property Enabled As Boolean
        Public Property URL As String = ""
        Public Property TimerMinutes As Integer = 60
        Public Property FailuresCounter As Integer
        Public Property MaxFailuresEnabled As Integer = 3
    End Class

    Public Class LicMasterSync
        Public Property Enabled As Boolean
        Public Property IsMasterSyncServer As Boolean
        Public Property SyncServers As New List(Of SyncServer)

        Public Class SyncServer
            Public Property Enabled As Boolean
            Public Property SyncServerURL As String = ""
        End Class
    End Class

    Public Class LicSkipLicenseDateCheck
        Public Property SchemeGUID As String = ""
    End Class

    Public Module LicenseFile

        ''' <summary>Path of the site's licence file.</summary>
        Public Function LicenseFilePath() As String
            Return Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data", "license.xml")
        End Function

        ''' <summary>Writes the licence back to App_Data/license.xml.</summary>
        Public Sub RewriteLicense(lic As Lic)
            Dim serializer As New XmlSerializer(GetType(Lic))
            Using stream As New FileStream(LicenseFilePath(), FileMode.Create, FileAccess.Write)
                serializer.Serialize(stream, lic)
            End Using
        End Sub

    End Module

End Namespace

Namespace AutoprovLibs.ServerLicense.Enums

    Public Enum ServerType
        Primary = 0
        Secondary = 1
    End Enum

End Namespace
