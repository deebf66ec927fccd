Imports System.IO
Imports System.Xml.Serialization

Namespace AutoprovLibs.v2.Config

    Public Module ConfigFile

        Private ReadOnly pConfigs As New Dictionary(Of Integer, AutoprovLibs.v2.Structures.Config)

        ''' <summary>
        ''' The global configuration from App_Data/config.xml (plain XML of Structures.Config),
        ''' cached per index until reload is asked. A missing file gives the defaults. The cache is not
        ''' HttpRuntime.Cache: Global's background tasks read the configuration inside that cache's
        ''' removal callbacks, where Mono's cache refuses to be entered again.
        ''' </summary>
        Public Function GetConfig(reload As Boolean, index As Integer) As AutoprovLibs.v2.Structures.Config
            Dim config As AutoprovLibs.v2.Structures.Config = Nothing
            If Not pConfigs.TryGetValue(index, config) OrElse reload Then
                Dim fileName As String = Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data", "config.xml")
                If File.Exists(fileName) Then
                    Using stream As New FileStream(fileName, FileMode.Open, FileAccess.Read)
                        config = New XmlSerializer(GetType(AutoprovLibs.v2.Structures.Config)).Deserialize(stream)
                    End Using
                Else
                    config = New AutoprovLibs.v2.Structures.Config
                End If
                SyncLock pConfigs
                    pConfigs(index) = config
                End SyncLock
            End If
            Return config
        End Function

    End Module

End Namespace

Namespace AutoprovLibs.v2.Config.Enums

    Public Enum ServerSyncType
        PhoneLicenses = 0
    End Enum

End Namespace
