Namespace HelpersAutoprov

    ''' <summary>The application-wide values of the site, kept in HttpContext.Current.Application.</summary>
    Public Class Application

        ''' <summary>The value; created first (see SetApplicationGlobalVariable) when it is not set.</summary>
        Public Shared Function GetApplicationGlobalVariable(name As String) As Object
            Dim app As HttpApplicationState = HttpContext.Current.Application
            If app(name) Is Nothing Then SetApplicationGlobalVariable(name, False)
            Return app(name)
        End Function

        ''' <summary>
        ''' Sets the value when it is not set, or anew when reload is True:
        ''' AppVarName_License: the server licence from App_Data/license.xml;
        ''' AppVarName_Profiles: the schemes from the database;
        ''' Application_HTTPIncomingRequests_Polls/_QuickValidation, Application_TokenList: empty lists;
        ''' Application_Context: the current HttpContext (for the background tasks);
        ''' AppAllowCloseDbConnection: True; Application_AutoBackup: False (no setting turns it on);
        ''' Application_AutoBackupTimer, Application_PollCounterTimer: 0;
        ''' Application_NinjaToolsHelper: a HelpersNinjaTools.
        ''' </summary>
        Public Shared Sub SetApplicationGlobalVariable(name As String, reload As Boolean)
            Dim app As HttpApplicationState = HttpContext.Current.Application
            If Not reload AndAlso app(name) IsNot Nothing Then Exit Sub

            Dim value As Object
            Select Case name
                Case "AppVarName_License" : value = ReadLicense()
                Case "AppVarName_Profiles" : value = Profiles.LoadProfiles()
                Case "Application_HTTPIncomingRequests_Polls", "Application_HTTPIncomingRequests_QuickValidation"
                    value = New List(Of AutoprovLibs.v2.Structures.Application.HttpIncomingRequest)
                Case "Application_TokenList" : value = New List(Of AutoprovLibs.v2.Structures.Application.Token)
                Case "Application_Context" : value = HttpContext.Current
                Case "AppAllowCloseDbConnection" : value = True
                Case "Application_AutoBackup" : value = False
                Case "Application_AutoBackupTimer", "Application_PollCounterTimer" : value = 0
                Case "Application_NinjaToolsHelper" : value = New HelpersNinjaTools
                Case Else : Throw New ArgumentException("Unknown application variable: " & name, NameOf(name))
            End Select

            app.Lock()
            app(name) = value
            app.UnLock()
        End Sub

        ''' <summary>The server licence: App_Data/license.xml, the XML serialisation of ServerLicense.Lic.</summary>
        Private Shared Function ReadLicense() As AutoprovLibs.ServerLicense.Lic
            Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(AutoprovLibs.ServerLicense.Lic))
            Using stream As New System.IO.FileStream(System.IO.Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data", "license.xml"), System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Return CType(serializer.Deserialize(stream), AutoprovLibs.ServerLicense.Lic)
            End Using
        End Function

        ''' <summary>
        ''' Sets Application("AppDbConnections") to the connections of App_Data/config.ini (one [section]
        ''' each: server, port, database, user, password, serverid) when it is not set, or anew on reload.
        ''' </summary>
        Public Shared Sub SetDbConnectionsII(reload As Boolean)
            Dim app As HttpApplicationState = HttpContext.Current.Application
            If Not reload AndAlso app("AppDbConnections") IsNot Nothing Then Exit Sub
            Dim connections As List(Of HelpersObnorelPublic.SQL2.DB_Connection) = HelpersObnorelPublic.SQL2.ReadConfigIni(System.IO.Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data", "config.ini"))
            app.Lock()
            app("AppDbConnections") = connections
            app.UnLock()
        End Sub

        Public Class v2

            ''' <summary>
            ''' Sets Application("Application_DEVICE_MAC_STATIC_INDEX_{interaction type}"), the index per
            ''' device MAC of that kind of request, to an empty Dictionary(Of String, Integer) when it
            ''' is not set, or anew on reload.
            ''' </summary>
            Public Shared Sub SetApplicationGlobalVariable(config As AutoprovLibs.v2.Structures.Config, interactionType As AutoprovLibs.v2.Structures.Config.Enums.InteractionType, reload As Boolean)
                Dim app As HttpApplicationState = HttpContext.Current.Application
                Dim name As String = "Application_DEVICE_MAC_STATIC_INDEX_" & [Enum].GetName(GetType(AutoprovLibs.v2.Structures.Config.Enums.InteractionType), interactionType)
                If Not reload AndAlso app(name) IsNot Nothing Then Exit Sub
                app.Lock()
                app(name) = New Dictionary(Of String, Integer)
                app.UnLock()
            End Sub

        End Class

    End Class

End Namespace
