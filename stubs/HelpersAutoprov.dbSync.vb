' STAND-IN for the server-to-server sync of phone licences (HelpersAutoprov.dbSync). There are no
' sync servers here: it syncs nothing and returns no results.
Namespace HelpersAutoprov.dbSync

    Public Class PhoneLicensing

        ''' <summary>Stand-in: an empty result list.</summary>
        Public Shared Function SyncLicenses(license As AutoprovLibs.ServerLicense.Lic, config As AutoprovLibs.v2.Structures.Config, incomingPhoneCallsSinceDays As Integer, requestType As HelpersAutoprov.Enums.Sync.RequestType, licenseKey As String) As List(Of AutoprovLibs.v2.Structures.Sync.SyncResult)
            Return New List(Of AutoprovLibs.v2.Structures.Sync.SyncResult)
        End Function

    End Class

End Namespace
