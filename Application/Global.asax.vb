Imports System.IO
Imports System.Web
Imports System.Web.Caching

''' <summary>
''' Per-application event handler. BeginRequest routes a few paths directly, throttles repeated poll
''' and quick-validation calls using shared lists in application state, and serves a token-protected
''' dump of the poll list. It also keeps recurring background tasks alive through cache items whose
''' expiry callbacks run the task and schedule it again.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication

    ''' <summary>
    ''' Set by Global_BeginRequest when the database is not reachable or, on a primary server, no
    ''' agent GUID is returned. As an instance field it belongs to the pooled HttpApplication object
    ''' and can outlive the request that set it.
    ''' </summary>
    Private pApplicationErrorString As String = ""

    ''' <summary>
    ''' Runs after the page or handler has executed, so the cache policy set here overrides what the
    ''' handler chose for the same response. The empty Catch means a failure while reading the path
    ''' or setting the policy never turns into an error for the client.
    ''' </summary>
    Private Sub Global_PostRequestHandlerExecute(sender As Object, e As EventArgs) Handles Me.PostRequestHandlerExecute
        Try
            Dim requestedExtension As String
            ' GetExtension includes the leading dot and returns an empty string when the path has
            ' none. For example "/app/poll" gives "", none of the tests below match, and caching
            ' is left untouched.
            requestedExtension = Path.GetExtension(HttpContext.Current.Request.Path)
            ' The comparison ignores case, so ".PNG" matches ".png". VB Or evaluates all seven
            ' tests even after one has matched.
            If requestedExtension.EndsWith(".aspx", StringComparison.InvariantCultureIgnoreCase) _
            Or requestedExtension.EndsWith(".ashx", StringComparison.InvariantCultureIgnoreCase) _
            Or requestedExtension.EndsWith(".xml", StringComparison.InvariantCultureIgnoreCase) _
            Or requestedExtension.EndsWith(".js", StringComparison.InvariantCultureIgnoreCase) _
            Or requestedExtension.EndsWith(".css", StringComparison.InvariantCultureIgnoreCase) _
            Or requestedExtension.EndsWith(".jpg", StringComparison.InvariantCultureIgnoreCase) _
            Or requestedExtension.EndsWith(".png", StringComparison.InvariantCultureIgnoreCase) Then

                ' Together the seven settings forbid every cache along the way: no-cache and
                ' no-store headers, an expiry one minute in the past, no server output cache, no
                ' copy in browser history, no server use of the expiry date, and revalidation
                ' required for all caches.
                Response.Cache.SetCacheability(HttpCacheability.NoCache)
                Response.Cache.SetExpires(Now.AddMinutes(-1))
                Response.Cache.SetNoStore()
                Response.Cache.SetNoServerCaching()
                Response.Cache.SetAllowResponseInBrowserHistory(False)
                Response.Cache.SetValidUntilExpires(False)
                Response.Cache.SetRevalidation(HttpCacheRevalidation.AllCaches)

            End If

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Request entry point for the site, and the order matters. Static files leave first, then
    ''' legacy names are redirected and the throttle lists pruned. Cheap answers (ping, throttled
    ''' polls, svc.aspx) end the response before application variables are reset and config is read,
    ''' polls are dispatched before the database checks, and only the remaining pages schedule
    ''' background tasks.
    ''' </summary>
    Private Sub Global_BeginRequest(sender As Object, e As EventArgs) Handles Me.BeginRequest
        Dim currentRequest As HttpRequest
        currentRequest = HttpContext.Current.Request

        Dim reqPath, reqQuery, reqPathAndQuery, reqPathWithoutQuery As String
        reqPath = currentRequest.Path
        ' reqQuery is the query as returned by RemoveQueryParam for "sessionid", keeping
        ' Url.Query's leading "?" form. It is reused for the redirect targets below and, joined to
        ' the path, as the throttle key.
        reqQuery = HelpersObnorelPublic.HTTP.RemoveQueryParam(currentRequest.Url.Query, "sessionid")
        reqPathAndQuery = reqPath & reqQuery
        reqPathWithoutQuery = currentRequest.Url.GetLeftPart(UriPartial.Path)

        Dim requestedExtension As String
        requestedExtension = Path.GetExtension(reqPath)
        ' Anything other than .aspx or .ashx, e.g. "/css/site.css", stops here. Static files
        ' therefore never touch the throttle lists, the token exchange or the background
        ' scheduling.
        If Not (requestedExtension.EndsWith(".aspx", StringComparison.InvariantCultureIgnoreCase) Or requestedExtension.EndsWith(".ashx", StringComparison.InvariantCultureIgnoreCase)) Then Exit Sub

        ' These EndsWith calls use the default culture-sensitive, case-sensitive comparison, so
        ' "TEMP01.aspx" is not redirected. Redirect with one argument ends the response, and the
        ' relative target resolves against the current folder: "/x/temp02.aspx?a=1" goes to
        ' "/x/license2.aspx?a=1".
        If reqPath.EndsWith("temp01.aspx") Or reqPath.EndsWith("temp02.aspx") Or reqPath.EndsWith("temp03.aspx") Then
            HttpContext.Current.Response.Redirect("license2.aspx" & reqQuery)
        End If

        ' Same pattern as above for a second group of names, carrying the filtered query to the
        ' new target.
        If reqPath.EndsWith("temp11.aspx") Or reqPath.EndsWith("temp12.aspx") Or reqPath.EndsWith("temp13.aspx") Then
            HttpContext.Current.Response.Redirect("yoda.aspx" & reqQuery)
        End If

        ' Both lists live in application state and are shared by every concurrent request, which
        ' is why each read or change below happens inside a SyncLock on the list object itself.
        Dim reqList, reqListQuickValidation As List(Of AutoprovLibs.v2.Structures.Application.HttpIncomingRequest)
        reqList = HelpersAutoprov.Application.GetApplicationGlobalVariable("Application_HTTPIncomingRequests_Polls")
        ' Ticks are 100 ns units, so dividing by 10^7 gives whole seconds on the DateTime tick
        ' scale. The division is floating point and CLng rounds rather than truncates, so 12.6 s
        ' worth of ticks becomes 13.
        Dim requestTimestamp As Long = CLng(Now.Ticks / (10 ^ 7))
        ' Null entries are removed first so the timestamp lambda that follows never dereferences
        ' Nothing. Then anything older than 60 seconds is dropped: with requestTimestamp 1000,
        ' entries stamped 939 or earlier go and 940 stays.
        SyncLock reqList
            reqList.RemoveAll(Function(x) x Is Nothing)
            reqList.RemoveAll(Function(x) x.timestamp < (requestTimestamp - 60))
        End SyncLock

        reqListQuickValidation = HelpersAutoprov.Application.GetApplicationGlobalVariable("Application_HTTPIncomingRequests_QuickValidation")
        ' The quick-validation list uses the same 60-second horizon but is pruned independently,
        ' so each list keeps its own history.
        SyncLock reqListQuickValidation
            reqListQuickValidation.RemoveAll(Function(x) x Is Nothing)
            reqListQuickValidation.RemoveAll(Function(x) x.timestamp < (requestTimestamp - 60))
        End SyncLock

        ' Health check answered before any configuration or database work. Exit Sub guarantees
        ' nothing below runs for ping even if control comes back from End.
        If (reqPath.EndsWith("ping.aspx")) Then
            With HttpContext.Current.Response
                .StatusCode = 200
                .Write("<!DOCTYPE html><html xmlns=""http://www.w3.org/1999/xhtml""><body></body></html>")
                .End()
            End With
            Exit Sub
        End If

        ' Deliberately empty branch: these license pages and yoda.aspx are exempt from both
        ' throttles and fall straight through to the processing below.
        If (reqPath.EndsWith("licensing/default/license.aspx", StringComparison.InvariantCultureIgnoreCase) _
                Or reqPath.EndsWith("licensing/dalmetro/license.aspx", StringComparison.InvariantCultureIgnoreCase) _
                Or reqPath.EndsWith("yoda.aspx", StringComparison.InvariantCultureIgnoreCase)) Then

        ElseIf reqPath.EndsWith("poll.aspx") Or reqPath.EndsWith("poll2.aspx") Then
            ''============================================================================================================================================
            ''COUNT the amonut of  //poll.aspx// http requests and discard if over limit
            ''============================================================================================================================================
            Dim REQinList As AutoprovLibs.v2.Structures.Application.HttpIncomingRequest
            ' A request is rejected when the identical path and query was accepted less than 5
            ' seconds ago. If one was accepted at 100, a repeat at 104 is rejected (100 > 99) and
            ' one at 105 passes (100 > 100 is false). poll.aspx and poll2.aspx share this list but
            ' have different keys because the path differs.
            SyncLock reqList
                REQinList = reqList.Find(Function(x) x.pathAndQuery = reqPathAndQuery And x.timestamp > (requestTimestamp - 5))
            End SyncLock

            If REQinList IsNot Nothing Then
                ''discard request
                With HttpContext.Current.Response
                    ' The rejection still carries status 200, so a caller must read the body to
                    ' tell a throttled answer from a real one.
                    .StatusCode = 200
                    .Write("<!DOCTYPE html><html xmlns=""http://www.w3.org/1999/xhtml""><body>wait x seconds for next request please</body></html>")
                    .End()
                End With
                Exit Sub
            End If

            ''add the current request
            Dim requ As New AutoprovLibs.v2.Structures.Application.HttpIncomingRequest
            ' Only accepted requests are recorded, so the 5-second window counts from the last
            ' accepted call. Rejected retries do not push it further out.
            requ.timestamp = requestTimestamp
            requ.pathAndQuery = reqPathAndQuery
            SyncLock reqList
                reqList.Add(requ)
            End SyncLock

        ElseIf reqPath.EndsWith("quickvalidation.aspx") Then
            ''============================================================================================================================================
            ''COUNT the amonut of  //quickvalidation.aspx// http requests and discard if over limit
            ''============================================================================================================================================
            Dim REQinList As AutoprovLibs.v2.Structures.Application.HttpIncomingRequest
            ' Same 5-second rule as for polls, but against the quick-validation list, so heavy
            ' polling never throttles quick validations and vice versa.
            SyncLock reqListQuickValidation
                REQinList = reqListQuickValidation.Find(Function(x) x.pathAndQuery = reqPathAndQuery And x.timestamp > (requestTimestamp - 5))
            End SyncLock

            If REQinList IsNot Nothing Then
                ''discard request
                With HttpContext.Current.Response
                    .StatusCode = 200
                    .Write("<!DOCTYPE html><html xmlns=""http://www.w3.org/1999/xhtml""><body>wait x seconds for next request please</body></html>")
                    .End()
                End With
                Exit Sub
            End If

            ''add the current request
            Dim requ As New AutoprovLibs.v2.Structures.Application.HttpIncomingRequest
            requ.timestamp = requestTimestamp
            requ.pathAndQuery = reqPathAndQuery
            SyncLock reqListQuickValidation
                reqListQuickValidation.Add(requ)
            End SyncLock
        End If

        Try
            ' Two-step exchange for reading the poll list. A call with
            ' cmd=ShowBufferHttpIncomingRequests and no token gets a fresh encrypted token.
            ' Presenting that token within 10 seconds returns the serialized list, encrypted with
            ' a key tied to the token; every svc.aspx request ends the response below, whatever
            ' the command.
            If reqPath.EndsWith("svc.aspx", StringComparison.InvariantCultureIgnoreCase) Then
                Dim requestCMD, requestToken, requestToken__AES As String
                ' Params merges query string, form, cookies and server variables, so cmd and token
                ' may arrive by GET or POST.
                requestCMD = currentRequest.Params.Item("cmd")
                requestToken = currentRequest.Params.Item("token")

                If requestCMD = "ShowBufferHttpIncomingRequests" And String.IsNullOrEmpty(requestToken) Then
                    Dim token As String
                    ' The token is an underscore followed by NewGUID(32); the same string is
                    ' stored in the list and sent back encrypted.
                    token = "_" & HelpersObnorelPublic.Common.NewGUID(32)

                    Dim tokenList As List(Of AutoprovLibs.v2.Structures.Application.Token)
                    tokenList = HelpersAutoprov.Application.GetApplicationGlobalVariable("Application_TokenList")
                    SyncLock tokenList
                        ' Token times are raw Ticks, unlike the second-based request lists:
                        ' Now.AddSeconds(-10).Ticks is Now.Ticks minus 100,000,000. Expired tokens
                        ' are purged each time a new one is issued.
                        tokenList.RemoveAll(Function(x) x.timestamp < Now.AddSeconds(-10).Ticks)
                        tokenList.Add(New AutoprovLibs.v2.Structures.Application.Token With {.token = token, .timestamp = Now.Ticks})
                    End SyncLock

                    ' Key material is the SHA-256 string of a fixed secret: the key is its first
                    ' 32 characters and the IV the 16 characters starting at index 31, so
                    ' character 31 is in both. The string must be at least 47 characters or
                    ' Substring throws into the Catch below. A client must derive key and IV the
                    ' same way to read the token.
                    requestToken__AES = HelpersObnorelPublic.Crypt.SHA.GenerateSHAString("YOUR_SHARED_SECRET_HERE", HelpersObnorelPublic.Crypt.SHA.SHALength.SHA256)
                    Dim aes_key, aes_iv As String
                    aes_key = requestToken__AES.Substring(0, 32)
                    aes_iv = requestToken__AES.Substring(31, 16)

                    Dim aes As New HelpersObnorelPublic.Crypt.AES(aes_key, aes_iv, 256, System.Security.Cryptography.CipherMode.CBC, System.Text.Encoding.UTF8)
                    Dim data As Byte()
                    data = aes.EncryptData(System.Text.Encoding.UTF8.GetBytes(token))
                    ' The encrypted token goes out as a binary download named token.bin.
                    HelpersObnorelPublic.HTTP.ResponseBYTE(data, "token.bin", HelpersObnorelPublic.HTTP.ResponseType.Binary, System.Text.Encoding.UTF8, False)

                ElseIf requestCMD = "ShowBufferHttpIncomingRequests" And Not String.IsNullOrEmpty(requestToken) Then
                    Dim tokenList As List(Of AutoprovLibs.v2.Structures.Application.Token)
                    tokenList = HelpersAutoprov.Application.GetApplicationGlobalVariable("Application_TokenList")

                    Dim exists As Boolean
                    SyncLock tokenList
                        ' A token is valid only if it exists exactly and was issued within the
                        ' last 10 seconds. One issued at T and presented at T+11 s is not found,
                        ' and the response ends with nothing written.
                        exists = (tokenList.Find(Function(x) x.token = requestToken And x.timestamp > Now.AddSeconds(-10).Ticks) IsNot Nothing)
                    End SyncLock

                    If exists Then
                        ''remove obsolete tokens
                        SyncLock tokenList
                            ' Removing every entry with this token makes it single-use: a second
                            ' request with the same token fails the check above.
                            tokenList.RemoveAll(Function(x) x.token = requestToken)
                        End SyncLock

                        Dim xmlData() As Byte
                        SyncLock reqList
                            ' Serialized while holding the list lock so no concurrent request adds
                            ' or prunes entries mid-serialization.
                            xmlData = HelpersObnorelPublic.Data.SerializeList(reqList, False, "")
                        End SyncLock

                        ' This key is derived from the secret with the token appended, so each
                        ' dump uses a different key that only a holder of the decrypted token can
                        ' rebuild.
                        requestToken__AES = HelpersObnorelPublic.Crypt.SHA.GenerateSHAString("YOUR_SHARED_SECRET_HERE" & requestToken, HelpersObnorelPublic.Crypt.SHA.SHALength.SHA256)
                        Dim aes_key, aes_iv As String
                        aes_key = requestToken__AES.Substring(0, 32)
                        aes_iv = requestToken__AES.Substring(31, 16)

                        Dim aes As New HelpersObnorelPublic.Crypt.AES(aes_key, aes_iv, 256, System.Security.Cryptography.CipherMode.CBC, System.Text.Encoding.UTF8)
                        xmlData = aes.EncryptData(xmlData)
                        HelpersObnorelPublic.HTTP.ResponseBYTE(xmlData, "data.bin", HelpersObnorelPublic.HTTP.ResponseType.Binary, System.Text.Encoding.UTF8, False)
                    End If
                End If

                ' Reached for every svc.aspx request, including unknown commands and expired
                ' tokens, which therefore get an empty response instead of a page.
                HttpContext.Current.Response.End()
                Exit Sub
            End If
        Catch ex As Exception

        End Try


        ' Phone-call pages are answered before the application variables are reset and before
        ' config is read, so they do not start background tasks.
        If reqPath.EndsWith("phonecall.aspx", StringComparison.InvariantCultureIgnoreCase) = True Then
            Global_pages.PhoneCall.ResponsePage()
            Exit Sub
        End If


        ''============================================================================================================================================
        ''RESET the Application variables
        ''============================================================================================================================================
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_NinjaToolsHelper", False)
        ' From here on, each .aspx/.ashx request refreshes these application entries. They include
        ' Application_Context, the key every background callback below reads when it runs outside
        ' a request.
        HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_License", False)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("AppAllowCloseDbConnection", False)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_AutoBackup", False)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_AutoBackupTimer", False)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_PollCounterTimer", False)
        HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_Context", False)
        ''============================================================================================================================================
        ''RESET the Application Db connections
        ''============================================================================================================================================
        HelpersAutoprov.Application.SetDbConnectionsII(False)



        ' The web phone API is served after the variables and database connections are refreshed
        ' but before config is loaded.
        If (reqPath.EndsWith("webphoneapi.aspx", StringComparison.InvariantCultureIgnoreCase)) Then
            Global_WebPhoneAPI.Handler.HandleRequest()
            Exit Sub
        End If


        ''============================================================================================================================================
        ''GET GLOBAL CONFIG
        ''============================================================================================================================================
        Dim config As AutoprovLibs.v2.Structures.Config
        ' config may be Nothing. The code below checks for that before using its members, except
        ' for the offset resets, which receive it as is.
        config = AutoprovLibs.v2.Config.GetConfig(False, 0)

        ''============================================================================================================================================
        ''RESET the Application DEVICE_MAC_STATIC_INDEX variables
        ''============================================================================================================================================
        HelpersAutoprov.Application.v2.SetApplicationGlobalVariable(config, AutoprovLibs.v2.Structures.Config.Enums.InteractionType.Count_Device_MAC_Offset, False)
        HelpersAutoprov.Application.v2.SetApplicationGlobalVariable(config, AutoprovLibs.v2.Structures.Config.Enums.InteractionType.PollRequest_Device_MAC_Offset, False)
        HelpersAutoprov.Application.v2.SetApplicationGlobalVariable(config, AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ConfigRefreshRequest__Device_named_MAC_RI, False)
        HelpersAutoprov.Application.v2.SetApplicationGlobalVariable(config, AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ProvisioningRequest__Device_Identifier_MAC, False)

        ''============================================================================================================================================
        ''GLOBAL LOG
        ''============================================================================================================================================
        If (config IsNot Nothing) Then
            If config.Logging IsNot Nothing Then
                ' Global logging is on when any logging entry has Type "99". The flag is shared
                ' and only reassigned when config and its Logging list exist; otherwise it keeps
                ' the value from an earlier request.
                Consts.g_GLOBAL_LOG = (config.Logging.Find(Function(x) x.Type = "99") IsNot Nothing)
            End If
        End If

        If (Consts.g_GLOBAL_LOG) Then
            ' The path and query are wrapped in an Exception because that is what the logging call
            ' accepts; no error has occurred.
            HelpersAutoprov.Log.Global(New Exception(reqPathAndQuery), "Global_BeginRequest")
        End If


        ' Polls and quick validations are dispatched before the database checks and background
        ' scheduling, so high-volume device traffic skips that work.
        If (reqPath.EndsWith("poll.aspx", StringComparison.InvariantCultureIgnoreCase) = True _
            Or reqPath.EndsWith("poll2.aspx", StringComparison.InvariantCultureIgnoreCase) = True) Then
            Global_pages.Poll.ResponsePage()
            Exit Sub
        ElseIf (reqPath.EndsWith("quickvalidation.aspx", StringComparison.InvariantCultureIgnoreCase) = True) Then
            global_quickvalidation.ResponsePage()
            Exit Sub
        End If


        ''============================================================================================================================================
        ''Validate DB connection
        ''============================================================================================================================================
        If Not HelpersObnorelPublic.SQL2.DbIsAccessible() Then
            ' The message is only stored in the instance field; the request continues.
            pApplicationErrorString = "Data base is not accessible!<br>Please start the autoprovisioning editor to difine database connection or chech the config.ini file!"
        End If

        Dim license As AutoprovLibs.ServerLicense.Lic
        license = Application.Item("AppVarName_License")
        ' Only primary servers run the agent query, and an empty GUID result is treated as an
        ' unusable database link.
        If (license.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Primary) Then
            Dim agentGUID As String
            agentGUID = HelpersAutoprov.Queries.GlobalQueries.GetFirstAgentGUID()
            If (agentGUID = "") Then
                pApplicationErrorString = "No data could be requested from database<br>DevArt connector is not registered!"
            End If
        End If

        If (reqPath.EndsWith("message.aspx", StringComparison.InvariantCultureIgnoreCase) = True) Then
            Global_pages.Message.ResponsePage()
        ElseIf (reqPath.EndsWith("doCollectAndClearIncomingPolls.aspx")) Then
            ' True bypasses the night-time window inside CollectAndClearIncomingPolls, so this
            ' page archives and drops tables at any hour.
            CollectAndClearIncomingPolls(True)

            With HttpContext.Current.Response
                .StatusCode = 200
                .Write("<!DOCTYPE html><html xmlns=""http://www.w3.org/1999/xhtml""><body>done</body></html>")
                .End()
            End With

        Else
            Dim orig_license As AutoprovLibs.ServerLicense.Lic
            orig_license = HelpersAutoprov.Application.GetApplicationGlobalVariable("AppVarName_License")

            ' Intervals are passed in seconds, so TimerMinutes 30 gives 1800. DoBgTask ignores the
            ' call while the task is already scheduled, so calling it on every page request does
            ' not restart the timer.
            If orig_license.MasterLicenseOnlineCheck.Enabled Then DoBgTask(BgTasks.MasterLicenseOnlineCheck, orig_license.MasterLicenseOnlineCheck.TimerMinutes * 60)

            ' CBool and CInt of a missing entry give False and 0, so a missing setting disables
            ' the import from the primary.
            If CBool(Application("Application_AutoBackup")) And CInt(Application("Application_AutoBackupTimer")) > 0 Then
                DoBgTask(BgTasks.ImportFromPrimary, CInt(Application("Application_AutoBackupTimer")))
            End If

            If (config IsNot Nothing AndAlso config.ServerSyncs IsNot Nothing) Then
                Dim phoneSyncConfig As AutoprovLibs.v2.Structures.Config.ServerSync
                phoneSyncConfig = config.ServerSyncs.Find(Function(x) x.Type = AutoprovLibs.v2.Config.Enums.ServerSyncType.PhoneLicenses)
                If phoneSyncConfig IsNot Nothing Then
                    If phoneSyncConfig.IsBgTask Then DoBgTask(BgTasks.SyncPhoneLicenses, phoneSyncConfig.BgTaskTimerInMinutes * 60)
                End If
            End If

            ' 1440 minutes times 60 is 86,400 seconds, one day between backups.
            DoBgTask(BgTasks.DbBackup, 1440 * 60)

            ' 2 * 60 * 60 is 7,200 seconds. The task only does work from 01:00 to 03:59, and a
            ' two-hour cycle lands at least once in that three-hour window, give or take the
            ' cache's expiry timing.
            DoBgTask(BgTasks.CollectAndClearIncomingPolls, 2 * 60 * 60)

            DoBgTask(BgTasks.RemoveTerminatedLicenses, 2 * 60 * 60)

            If (orig_license.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Secondary) Or
               (orig_license.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Primary And orig_license.enableFallback) Then
                ' 18,000 seconds (five hours), only for secondaries or primaries with fallback
                ' enabled. These are the two cases in which PingSilbingServer has a target.
                DoBgTask(BgTasks.PingSilbingServer, 5 * 60 * 60)
            End If

            If orig_license.MasterSync IsNot Nothing Then
                If orig_license.MasterSync.Enabled AndAlso Not orig_license.MasterSync.IsMasterSyncServer AndAlso orig_license.MasterSync.SyncServers.Count > 0 Then
                    Dim syncServer As AutoprovLibs.ServerLicense.LicMasterSync.SyncServer = orig_license.MasterSync.SyncServers(0)
                    ' Only the first sync server is used. Its URL becomes the key extension, so
                    ' each distinct URL gets its own cache entry and timer, and the callback reads
                    ' the URL back out of the key.
                    If syncServer.Enabled = True Then DoBgTask(BgTasks.PingMasterSyncServer, 2 * 60 * 60, syncServer.SyncServerURL)
                End If
            End If
        End If
    End Sub

    ' Wired by its name, after the session module: Handles would run it before the session exists.
    Private Sub Application_AcquireRequestState(sender As Object, e As EventArgs)
        ''============================================================================================================================================
        ''GLOBAL_ACQUIRE_REQUEST_STATE
        ''============================================================================================================================================
        Try
            ''serverId
            Dim tmp_requestPrimaryServerGUID As String = Request.QueryString("server_guid")
            ' VB string comparison treats Nothing as "", so this is true only for a non-empty
            ' server_guid. An existing session value is kept when the parameter is absent.
            If (tmp_requestPrimaryServerGUID > "") Then Session.Item("Session_PrimaryServerGUID") = tmp_requestPrimaryServerGUID

            ' Defaults to connection index 0; only on secondaries are the application connections
            ' searched for a ServerID equal to server_guid, and with no match the index stays 0.
            ' VB equality also treats a missing server_guid as "", so it matches a connection with
            ' an empty ServerID.
            Dim index As Integer = 0
            Dim license As AutoprovLibs.ServerLicense.Lic = HelpersAutoprov.Application.GetApplicationGlobalVariable("AppVarName_License")
            If (license.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Secondary) Then
                Dim conn As HelpersObnorelPublic.SQL2.DB_Connection
                For Each conn In Application("AppDbConnections")
                    If (conn.ServerID = tmp_requestPrimaryServerGUID) Then
                        index = conn.Index
                        Exit For
                    End If
                Next
            End If

            ' Written on every request that has session state. When the handler has no session,
            ' the Session property throws and the empty Catch lets the request continue without
            ' it.
            Session.Item("SessDbConnectionIndex") = index
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Global_EndRequest(sender As Object, e As EventArgs) Handles Me.EndRequest

    End Sub

    Private Sub Global_Error(sender As Object, e As EventArgs) Handles Me.Error

    End Sub


    ''' <summary>
    ''' Application state is shared by all pooled HttpApplication instances, so disposing any one
    ''' instance clears these two entries for all of them. Lock keeps other instances from reading
    ''' them half-updated.
    ''' </summary>
    Private Sub Global_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        Application.Lock()
        Application.Item("Application_NinjaToolsHelper") = Nothing
        Application.Item("AppVarName_License") = Nothing
        Application.UnLock()
    End Sub

    ''' <summary>
    ''' Member names, not values, form the cache keys via Enum.GetName, e.g. "BG_TASK_DbBackup", so
    ''' renaming a member changes the key of its timer.
    ''' </summary>
    Private Enum BgTasks
        MasterLicenseOnlineCheck = 0
        DbBackup = 1
        ImportFromPrimary = 2
        SyncPhoneLicenses = 3
        CollectAndClearIncomingPolls = 4
        RemoveTerminatedLicenses = 5
        PingMasterSyncServer = 6
        PingSilbingServer = 7
    End Enum

#Region "Cache: Daily Process (background task) "
    ''' <summary>
    ''' Recurring timer built on the runtime cache. An item expiring at now plus seconds is inserted
    ''' with a removal callback, and the interval is stored as the item's value. On expiry the
    ''' callback runs the task and calls DoBgTask again with that value; an existing key means the
    ''' task is already pending and nothing happens.
    ''' </summary>
    Private Sub DoBgTask(bgTask As BgTasks, seconds As Integer, Optional bgTaskExtension As String = "")
        Dim cacheKey As String = "BG_TASK_" & [Enum].GetName(GetType(BgTasks), bgTask)

        ' The extension follows the first "&", e.g. "BG_TASK_PingMasterSyncServer&U". Enum names
        ' contain no "&", so the callback can split on the first one and recover U even if U
        ' contains more.
        If bgTaskExtension > "" Then
            cacheKey &= "&" & bgTaskExtension
        End If

        If (HttpRuntime.Cache(cacheKey) Is Nothing) Then
            Dim onCacheItemRemovedCallback As CacheItemRemovedCallback = Nothing
            Select Case bgTask
                Case BgTasks.MasterLicenseOnlineCheck
                    ' Each task has its own callback and there is no Case Else. An enum member
                    ' without a Case here would be inserted with no callback and never repeat.
                    onCacheItemRemovedCallback = New CacheItemRemovedCallback(AddressOf CacheItemRemoved_MasterLicenseOnlineCheck)
                Case BgTasks.DbBackup
                    onCacheItemRemovedCallback = New CacheItemRemovedCallback(AddressOf CacheItemRemoved_DbBackup)
                Case BgTasks.ImportFromPrimary
                    onCacheItemRemovedCallback = New CacheItemRemovedCallback(AddressOf CacheItemRemoved_ImportFromPrimary)
                Case BgTasks.SyncPhoneLicenses
                    onCacheItemRemovedCallback = New CacheItemRemovedCallback(AddressOf CacheItemRemoved_SyncPhonesLicense)
                Case BgTasks.CollectAndClearIncomingPolls
                    onCacheItemRemovedCallback = New CacheItemRemovedCallback(AddressOf CacheItemRemoved_CollectAndClearIncomingPolls)
                Case BgTasks.RemoveTerminatedLicenses
                    onCacheItemRemovedCallback = New CacheItemRemovedCallback(AddressOf CacheItemRemoved_RemoveTerminatedLicenses)
                Case BgTasks.PingMasterSyncServer
                    onCacheItemRemovedCallback = New CacheItemRemovedCallback(AddressOf CacheItemRemoved_PingMasterSyncServer)
                Case BgTasks.PingSilbingServer
                    onCacheItemRemovedCallback = New CacheItemRemovedCallback(AddressOf CacheItemRemoved_PingSilbingServer)
            End Select

            ' NotRemovable keeps memory pressure from evicting the item early, so only expiry or
            ' an explicit removal triggers the callback.
            HttpRuntime.Cache.Insert(
                key:=cacheKey,
                value:=seconds,
                dependencies:=Nothing,
                absoluteExpiration:=DateTime.Now.AddSeconds(seconds),
                slidingExpiration:=System.Web.Caching.Cache.NoSlidingExpiration,
                priority:=CacheItemPriority.NotRemovable,
                onRemoveCallback:=onCacheItemRemovedCallback)
        End If
    End Sub

    Private Sub CacheItemRemoved_MasterLicenseOnlineCheck(key As String, value As Object, reason As System.Web.Caching.CacheItemRemovedReason)
        ' Cache callbacks run outside any request with no HttpContext, so the context stored in
        ' application state is put in place first for helpers that read HttpContext.Current. The
        ' task runs before rescheduling, so if it throws, no new item is inserted until a page
        ' request schedules it again. The removal reason is not checked.
        HttpContext.Current = Application("Application_Context")
        MasterLicenseOnlineCheck_V2017()
        DoBgTask(BgTasks.MasterLicenseOnlineCheck, value)
    End Sub

    Private Sub CacheItemRemoved_DbBackup(key As String, value As Object, reason As System.Web.Caching.CacheItemRemovedReason)
        HttpContext.Current = Application("Application_Context")
        GenerateDbBackup()
        ' value is the interval stored at insert time, here 86,400, converted back to Integer for
        ' the next cycle.
        DoBgTask(BgTasks.DbBackup, value)
    End Sub

    Private Sub CacheItemRemoved_ImportFromPrimary(key As String, value As Object, reason As System.Web.Caching.CacheItemRemovedReason)
        HttpContext.Current = Application("Application_Context")
        ImportData()
        DoBgTask(BgTasks.ImportFromPrimary, value)
    End Sub

    ''' <summary>
    ''' Unlike the other callbacks, this one rereads config and uses the current
    ''' BgTaskTimerInMinutes rather than the stored value. A changed interval applies on the next
    ''' cycle, and turning IsBgTask off ends the chain.
    ''' </summary>
    Private Sub CacheItemRemoved_SyncPhonesLicense(key As String, value As Object, reason As System.Web.Caching.CacheItemRemovedReason)
        HttpContext.Current = Application("Application_Context")

        Dim config As AutoprovLibs.v2.Structures.Config
        config = AutoprovLibs.v2.Config.GetConfig(True, 0)

        If (config IsNot Nothing) Then
            If config.ServerSyncs IsNot Nothing Then
                Dim phoneSyncConfig As AutoprovLibs.v2.Structures.Config.ServerSync
                phoneSyncConfig = config.ServerSyncs.Find(Function(x) x.Type = AutoprovLibs.v2.Config.Enums.ServerSyncType.PhoneLicenses)
                If phoneSyncConfig IsNot Nothing Then
                    If phoneSyncConfig.IsBgTask Then
                        SyncPhoneLicenses(config)
                        DoBgTask(BgTasks.SyncPhoneLicenses, phoneSyncConfig.BgTaskTimerInMinutes * 60)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub CacheItemRemoved_CollectAndClearIncomingPolls(key As String, value As Object, reason As System.Web.Caching.CacheItemRemovedReason)
        HttpContext.Current = Application("Application_Context")
        ' False applies the 01:00–03:59 window, so most two-hourly firings only reschedule.
        CollectAndClearIncomingPolls(False)
        DoBgTask(BgTasks.CollectAndClearIncomingPolls, value)
    End Sub

    Private Sub CacheItemRemoved_RemoveTerminatedLicenses(key As String, value As Object, reason As System.Web.Caching.CacheItemRemovedReason)
        HttpContext.Current = Application("Application_Context")
        RemoveTerminatedLicenses()
        DoBgTask(BgTasks.RemoveTerminatedLicenses, value)
    End Sub

    Private Sub CacheItemRemoved_PingMasterSyncServer(key As String, value As Object, reason As System.Web.Caching.CacheItemRemovedReason)
        HttpContext.Current = Application("Application_Context")
        Dim additionalKeyInfo As String = ""
        ' Key "BG_TASK_PingMasterSyncServer&U" yields U. Without "&" the URL stays empty and the
        ' ping goes to just "index.aspx".
        If key.IndexOf("&") > -1 Then
            additionalKeyInfo = key.Substring(key.IndexOf("&") + 1)
        End If

        PingMasterSyncServer(additionalKeyInfo)

        ' The extracted URL is passed back so the next item gets the same key and that server's
        ' timer continues.
        DoBgTask(BgTasks.PingMasterSyncServer, value, additionalKeyInfo)
    End Sub

    Private Sub CacheItemRemoved_PingSilbingServer(key As String, value As Object, reason As System.Web.Caching.CacheItemRemovedReason)
        HttpContext.Current = Application("Application_Context")
        PingSilbingServer()
        DoBgTask(BgTasks.PingSilbingServer, value)
    End Sub

#End Region


    ''' <summary>
    ''' Works in two stages. A GET to the check URL's base decides reachability: a 404 counts as a
    ''' failure, and enough consecutive failures force demo mode. Any other status resets the
    ''' counter and sends an encrypted request whose answer can switch demo mode on or off; changes
    ''' are then written to the license and the editor is asked to reload it.
    ''' </summary>
    Private Sub MasterLicenseOnlineCheck_V2017()
        Dim orig_license As AutoprovLibs.ServerLicense.Lic
        orig_license = HelpersAutoprov.Application.GetApplicationGlobalVariable("AppVarName_License")
        Dim masterLicenseOnlineCheck_URL As String = orig_license.MasterLicenseOnlineCheck.URL
        Dim tmp_statusCode As System.Net.HttpStatusCode = Net.HttpStatusCode.OK
        Dim update_license, update_autoprovisiongEditor As Boolean

        ' Runs only when the check is enabled and the URL is non-empty and contains "?".
        ' "X/check.aspx?a=1" is cut to "X/check.aspx" and queried as "X/check.aspx?timestamp".
        If Not (orig_license.MasterLicenseOnlineCheck.Enabled = False Or (masterLicenseOnlineCheck_URL = "" OrElse masterLicenseOnlineCheck_URL.IndexOf("?") < 0)) Then
            update_license = False
            update_autoprovisiongEditor = False

            masterLicenseOnlineCheck_URL = Left(masterLicenseOnlineCheck_URL, masterLicenseOnlineCheck_URL.IndexOf("?"))
            ' ServicePointManager settings are process-wide, so this changes the allowed TLS
            ' versions for every later outgoing connection, not only this check.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12

            Dim REQUEST_URL As String = String.Format("{0}?timestamp", masterLicenseOnlineCheck_URL)
            HelpersObnorelPublic.HTTP.ReadFromURL(tmp_statusCode, REQUEST_URL, 20)

            ' Only NotFound counts as a failure; any other status, including server errors, takes
            ' the success branch below.
            If (tmp_statusCode = Net.HttpStatusCode.NotFound) Then

                ''Failed
                orig_license.MasterLicenseOnlineCheck.FailuresCounter += 1
                ' The license is rewritten on every failure so the growing counter persists
                ' between runs. With MaxFailuresEnabled 3, the counter going from 2 to 3 meets the
                ' limit below and forces demo mode.
                update_license = True

                ''SET "forceIsdemo" BY LICENSE CONFIGURATION
                If orig_license.MasterLicenseOnlineCheck.FailuresCounter >= orig_license.MasterLicenseOnlineCheck.MaxFailuresEnabled Then
                    orig_license.forceIsDemo = True
                    update_autoprovisiongEditor = True
                End If
            Else

                ''SUCCEED
                If (orig_license.MasterLicenseOnlineCheck.FailuresCounter <> 0) Then
                    ' The counter is rewritten only when it was non-zero, avoiding a license
                    ' rewrite on every successful check.
                    orig_license.MasterLicenseOnlineCheck.FailuresCounter = 0
                    update_license = True
                End If

                Try
                    ''Create AutoProv Master X License Check Request
                    Dim mlicReq As New AutoprovLibs.v2017.Structures.MasterXLicenseCheck.MasterRequest
                    mlicReq.CustomerGUID = orig_license.customerGUID

                    ''Serialize and Encrypt Request
                    Dim bytes() As Byte
                    bytes = HelpersObnorelPublic.Data.SerializeObject(mlicReq, False, "")
                    bytes = AutoprovLibs.v2017.Cloud.AESCrypto.Encryption.Bytes2Bytes(bytes, AutoprovLibs.v2017.Cloud.AES_Encryption_SDK_INTERN_KEY)

                    ''Send POST Request
                    Dim responseData As Byte()
                    responseData = Nothing
                    Dim httpException As Exception
                    httpException = Nothing
                    ' The POST goes to the full configured URL, query included, not the trimmed
                    ' one used above, and tmp_statusCode is overwritten with the POST's status.
                    HelpersObnorelPublic.HTTP.RequestPostFromURL(orig_license.MasterLicenseOnlineCheck.URL, bytes, 60, responseData, tmp_statusCode, httpException)

                    ''Decrypt and Deserialize Response
                    responseData = AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.Bytes2Bytes(responseData, AutoprovLibs.v2017.Cloud.AES_Encryption_SDK_INTERN_KEY)
                    ' If no data came back or decryption or deserialization fails, the Catch below
                    ' ends this stage and demo mode keeps its current value.
                    Dim masterResp As AutoprovLibs.v2017.Structures.MasterXLicenseCheck.MasterResponse
                    ' The answer counts only if it echoes this customer's GUID and reports the
                    ' entry as found.
                    masterResp = HelpersObnorelPublic.Data.DeserializeObject(Of AutoprovLibs.v2017.Structures.MasterXLicenseCheck.MasterResponse)(responseData, False, "")

                    ''Check Customer GUID and if Request.CustomerEntryFound Then
                    If masterResp.CustomerGUID = orig_license.customerGUID AndAlso masterResp.CustomerEntryFound Then

                        ''SET "forceIsDemo" BY LICENSE CONFIGURATION
                        If masterResp.Enabled = False And orig_license.forceIsDemo = False Then
                            ' Demo mode changes only when it disagrees with Enabled, so a
                            ' consistent state causes no rewrite and no editor reload.
                            orig_license.forceIsDemo = True
                            update_license = True
                            update_autoprovisiongEditor = True
                        ElseIf masterResp.Enabled = True And orig_license.forceIsDemo Then
                            orig_license.forceIsDemo = False
                            update_license = True
                            update_autoprovisiongEditor = True
                        End If

                    End If
                Catch ex As Exception
                End Try
            End If

            If update_license Then
                ' The license is rewritten first, then the application entry is refreshed so later
                ' requests see the new license.
                AutoprovLibs.ServerLicense.RewriteLicense(orig_license)
                HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_License", True)
            End If

            If update_autoprovisiongEditor Then

                Dim pathToReplace, pathFinal As String
                ' IIf evaluates both branches; both are plain strings here. Replace swaps every
                ' occurrence of the segment, so "h/interface" becomes
                ' "h/editor/index.aspx?reload_license" once the slash and page are appended.
                pathToReplace = IIf(orig_license.customerGUID = "local_windows_10", "interface", "NinjaAutoprov")
                pathFinal = IIf(orig_license.customerGUID = "local_windows_10", "editor", "NinjaAutoprovEditor")

                Dim tmp_fullURL As String = Replace(orig_license.autoprovURL, pathToReplace, pathFinal)
                If (tmp_fullURL > "" AndAlso Not tmp_fullURL.EndsWith("/")) Then tmp_fullURL &= "/"
                tmp_fullURL &= "index.aspx?reload_license"

                ' Only the call matters; its status is not examined.
                HelpersObnorelPublic.HTTP.ReadFromURL(tmp_statusCode, tmp_fullURL, 60)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Keeps at most DbBackupMaxCount backup files: old ones are deleted first so that, with the
    ''' new file written last, the folder holds max files.
    ''' </summary>
    Private Sub GenerateDbBackup()
        Try
            Dim max As Integer
            max = AutoprovLibs.v2.Config.GetConfig(False, 0).DbBackupMaxCount

            Dim backupPath As String
            backupPath = "C:\NinjaAutoprovAppData\db_backups\"
            Dim dirInfo As New DirectoryInfo(backupPath)
            ' DirectoryInfo caches Exists when created, so after CreateDirectory the check below
            ' still sees False and pruning is skipped that run, when the folder is empty anyway.
            If dirInfo.Exists = False Then
                System.IO.Directory.CreateDirectory(backupPath)
            End If

            If dirInfo.Exists Then
                Dim backupFiles As System.IO.FileInfo()
                backupFiles = dirInfo.GetFiles()

                Dim i As Integer

                Array.Sort(backupFiles, New HelpersObnorelPublic.Comparers.FileInfo.CreationTime_DESC())
                ' Files are sorted newest first and deleted from index max - 1 on, leaving max -
                ' 1. With max 5 and 7 files, indices 4 to 6 go, 4 remain, and the new backup makes
                ' 5. With max 0 the loop starts at -1, the guard skips it, and every file is
                ' deleted.
                If backupFiles.Length >= max Then
                    For i = max - 1 To backupFiles.Length - 1
                        If i > -1 Then backupFiles(i).Delete()
                    Next

                End If
            End If

            Dim buffer() As Byte
            buffer = Queries2.ImportExport.ExportData(True, True, True, True)

            Dim fullPathName As String
            ' The name carries the time to the second, so two runs in the same second would target
            ' the same file.
            fullPathName = String.Format("ninja_autoprov_backup_{0}.bin", Format(Now(), "yyyyMMdd_HHmmss"))
            fullPathName = Path.Combine("C:\NinjaAutoprovAppData\db_backups\", fullPathName)

            HelpersObnorelPublic.InOut.BytesToFile("", buffer, fullPathName)

        Catch ex As Exception
            ' Context is reassigned before logging so the logger has one even if the failure came
            ' early.
            HttpContext.Current = Application("Application_Context")
            HelpersAutoprov.Log.WriteLog("Global.asax_DbBackup", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' For each primary server in the license, downloads a dump from its services.aspx and imports
    ''' it into every application connection whose ServerID equals that server's GUID. Each
    ''' successful import also records an auto-backup entry with the byte count and row counters.
    ''' </summary>
    Private Sub ImportData()
        Try
            Dim license As AutoprovLibs.ServerLicense.Lic = HelpersAutoprov.Application.GetApplicationGlobalVariable("AppVarName_License")
            Dim updatedRows As Integer = 0
            Dim insertedRows As Integer = 0
            Dim failedRows As Integer = 0

            ' The server GUID is added only when fallback is enabled and a GUID exists.
            ' AutoprovURL is joined directly to "services.aspx", so it must end with "/": "h/"
            ' gives "h/services.aspx?get_dump&server_guid=G".
            Dim tmp_serverGUID As String = IIf(license.enableFallback = True And license.serverGUID > "", String.Format("&server_guid={0}", license.serverGUID), "")
            For Each oPrimServer In license.PrimaryServers
                Dim callURL As String = String.Format("{0}{1}?get_dump{2}", oPrimServer.AutoprovURL, "services.aspx", tmp_serverGUID)

                Dim ba() As Byte
                Dim ex As String = ""
                ' Each download may take up to 240 seconds, and servers are handled one after
                ' another on the cache callback thread.
                ba = HelpersObnorelPublic.HTTP.RequestBytes(callURL, "", "", "", 240, ex)
                Dim bytesLength As Integer = If(ba Is Nothing, 0, ba.Length)

                For Each conn As HelpersObnorelPublic.SQL2.DB_Connection In Application("AppDbConnections")
                    If conn.ServerID = oPrimServer.ServerGUID Then
                        Try
                            ' The import helpers pick the target database from these session
                            ' entries, so they are set per connection right before each import.
                            Session.Item("SessDbConnectionIndex") = conn.Index
                            Session.Item("Session_PrimaryServer") = (oPrimServer)
                            If Queries2.ImportExport.ImportData(ba, True, updatedRows, insertedRows, failedRows) = True Then
                                Queries2.ImportExport.SaveAutoBackup(ba.Length, updatedRows, insertedRows, failedRows)

                            End If

                        Catch ex2 As Exception
                            ' A failure is logged per connection and the loop continues with the
                            ' next connection and server.
                            HelpersAutoprov.Log.WriteLog("Global.asax_ImportData()", ex2.Message)
                        End Try
                    End If
                Next
            Next
        Catch ex As Exception
            HttpContext.Current = Application("Application_Context")
            HelpersAutoprov.Log.WriteLog("Global.asax_ImportData()", ex.Message)
        End Try
    End Sub

    Private Sub SyncPhoneLicenses(config As AutoprovLibs.v2.Structures.Config)
        Try
            Dim license As AutoprovLibs.ServerLicense.Lic = Application.Item("AppVarName_License")
            ' 15 is passed to SyncLicenses as the look-back in days for incoming phone calls.
            Dim incomingPhoneCallsSinceDAYS As Integer = 15

            Dim results As List(Of AutoprovLibs.v2.Structures.Sync.SyncResult) = HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(license, config, incomingPhoneCallsSinceDAYS, HelpersAutoprov.Enums.Sync.RequestType.phonelicense_getlicenses, "")

            Dim phoneSyncConfig As AutoprovLibs.v2.Structures.Config.ServerSync
            ' The caller only calls this after finding this entry, so Find is expected to return
            ' it here.
            phoneSyncConfig = config.ServerSyncs.Find(Function(x) x.Type = AutoprovLibs.v2.Config.Enums.ServerSyncType.PhoneLicenses)

            If phoneSyncConfig.SaveXmlResults Then
                Try
                    Dim xmlResults As String = HelpersObnorelPublic.XML.Converts.IndentXML(HelpersObnorelPublic.Data.GenericToXML(results, "SyncResults"))

                    ' One XML file per run, named by time to the second, in the configured folder,
                    ' which is created when missing. Any failure here is ignored and the sync
                    ' result still stands.
                    Dim xmlfNmPath As String = System.IO.Path.Combine(phoneSyncConfig.XmlResultsFolder, String.Format("sync_result_{0:yyyyMMdd_HHmmss}.xml", Now))
                    Dim dirInfo As New System.IO.DirectoryInfo(phoneSyncConfig.XmlResultsFolder)
                    If dirInfo.Exists = False Then dirInfo.Create()
                    HelpersObnorelPublic.InOut.WriteTextData(xmlfNmPath, xmlResults, Nothing)
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception
            HelpersAutoprov.Log.WriteLog("Global.asax_SyncPhoneLicenses()", ex.Message)
        End Try
    End Sub

    Private Sub PingMasterSyncServer(serviceURI As String)
        Try
            ' The URI is the sync server URL plus "index.aspx", so the URL must end with "/". Only
            ' an exception triggers the mail; a non-success status does not.
            serviceURI &= "index.aspx"

            Dim tmp_statusCode As Net.HttpStatusCode = Net.HttpStatusCode.OK
            HelpersObnorelPublic.HTTP.ReadFromURL(tmp_statusCode, serviceURI, 20)
        Catch ex As Exception
            Dim sb As New Text.StringBuilder
            With sb
                .Append("Exception on Global.PingMasterSyncServer() background task")
                .Append("<br><br>")
                .Append(HelpersAutoprov.Notifications.ExceptionToString(ex, "<br>"))
            End With

            HelpersAutoprov.Notifications.SendMail("Error on Autoprov BG tasks", sb.ToString(), Nothing, Nothing)
        End Try
    End Sub


    Private Sub PingSilbingServer()
        Dim emailReceiverList As New List(Of HelpersObnorelPublic.EMail.EmailReceiver)
        ' Built before Try so the bad-status mail and the exception mail below both reach the same
        ' two receivers, one as To and one as Cc.
        emailReceiverList.Add(New HelpersObnorelPublic.EMail.EmailReceiver(HelpersObnorelPublic.EMail.EmailReceiverType.maiTo, "ops.one@mail.example", "Operator One"))
        emailReceiverList.Add(New HelpersObnorelPublic.EMail.EmailReceiver(HelpersObnorelPublic.EMail.EmailReceiverType.maiCc, "ops.two@mail.example", "Operator Two"))

        Try
            Dim orig_license As AutoprovLibs.ServerLicense.Lic
            orig_license = HelpersAutoprov.Application.GetApplicationGlobalVariable("AppVarName_License")

            Dim serviceURI, serverURL As String
            serverURL = String.Empty
            ' Target choice mirrors the scheduling condition: a secondary pings its first primary,
            ' and a primary with fallback pings its fallback URL. In any other case serverURL
            ' stays empty and the request is built from it anyway.
            If orig_license.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Secondary Then
                If orig_license.PrimaryServers IsNot Nothing AndAlso orig_license.PrimaryServers.Count > 0 Then
                    serverURL = orig_license.PrimaryServers(0).AutoprovURL
                End If
            ElseIf orig_license.serverType = AutoprovLibs.ServerLicense.Enums.ServerType.Primary AndAlso orig_license.enableFallback Then
                serverURL = orig_license.fallbackAutoprovURL
            End If


            serviceURI = HelpersAutoprov.Services.BuildServiceURL(serverURL, AutoprovSharedLibs.Enums.Services.ServiceType.pingserver,
                                                                  HelpersObnorelPublic.Common.NewGUID(12),
                                                                  orig_license.serverGUID, "")
            Dim tmp_statusCode As Net.HttpStatusCode
            HelpersObnorelPublic.HTTP.ReadFromURL(tmp_statusCode, serviceURI, 30)

            ' Any status above 299 is treated as unavailable, so a 302 redirect also sends a mail.
            If CInt(tmp_statusCode) > 299 Then
                Dim sb As New Text.StringBuilder
                With sb
                    .Append("Exception on Global.PingSilbingServer() background task")
                    .Append("<br><br>")
                    .Append("Server is not available!")
                    .Append("<br><br>")
                    .AppendFormat("Timestamp: {0:yyyy-MM-dd HH:mm:ss}", Now)
                    .Append("<br><br>")
                    .AppendFormat("Net.HttpStatusCode: {0} [{1}]", CInt(tmp_statusCode), [Enum].GetName(GetType(Net.HttpStatusCode), tmp_statusCode))
                    .Append("<br><br>")
                    .AppendFormat("{0}", serviceURI)
                End With

                HelpersAutoprov.Notifications.SendMail("Error on Autoprov BG tasks", sb.ToString(), emailReceiverList, Nothing)
            End If
        Catch ex As Exception
            Dim sb As New Text.StringBuilder
            With sb
                .Append("Exception on Global.PingSilbingServer() background task")
                .Append("<br><br>")
                .Append(HelpersAutoprov.Notifications.ExceptionToString(ex, "<br>"))
            End With
            HelpersAutoprov.Notifications.SendMail("Error on Autoprov BG tasks", sb.ToString(), emailReceiverList, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Archives each past day's rows of the incoming-poll table into its own backup table, tidies
    ''' the main table, drops backup tables older than 15 days and writes a log file. The SQL
    ''' (backticks, CURDATE, REPAIR, OPTIMIZE) is MySQL dialect.
    ''' </summary>
    Private Sub CollectAndClearIncomingPolls(forceRun As Boolean)
        Dim runTask As Boolean
        If Not forceRun Then
            Dim tmp = Now()
            ' Runs only in hours 1, 2 and 3, so 00:59 and 04:00 both skip. forceRun bypasses this
            ' check.
            runTask = (tmp.Hour > 0 And tmp.Hour < 4)
            If Not runTask Then Exit Sub
        End If

        Dim sbLOG As New Text.StringBuilder

        sbLOG.AppendLine("#STARTING CollectAndClearIncomingPolls()")
        ' "hh" is the 12-hour clock without AM/PM, so 13:05 and 01:05 log the same.
        sbLOG.AppendLine(Format(Now(), "yyyy-MM-dd hh:mm:ss"))
        Try
            Dim DB_NAME, TABLE_POLL_INCOMING, TABLE_POLL_INCOMING_WITHOUT_SHOPORDER,
                TABLE_POLL_INCOMING_BACKUP, TABLE_POLL_INCOMING_BACKUP_PREFIX As String
            DB_NAME = HelpersObnorelPublic.SQL2.GetDbConnection(False).Database
            TABLE_POLL_INCOMING = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.terzbautoprov_poll_incoming)
            TABLE_POLL_INCOMING_WITHOUT_SHOPORDER = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.terzbautoprov_poll_incoming_without_shoporder)
            TABLE_POLL_INCOMING_BACKUP_PREFIX = String.Format("{0}_bkp_", TABLE_POLL_INCOMING)

            Dim TABLE_POLL_LOG = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.terzbautoprov_poll_log)

            ''================================================================================================================================
            ''================================================================================================================================
            Dim ar_DISTINCT_DATES As ArrayList

            Dim selectDatesSQLcmd As New Text.StringBuilder
            ' Today's rows are never archived; only whole past days are.
            selectDatesSQLcmd.Append("SELECT DISTINCT DATE(CreatedDate) AS DistinctDates")
            selectDatesSQLcmd.AppendFormat(" FROM {0}", TABLE_POLL_INCOMING)
            selectDatesSQLcmd.Append(" WHERE CreatedDate<CURDATE()")
            selectDatesSQLcmd.Append(" ORDER BY DistinctDates ASC")
            ar_DISTINCT_DATES = HelpersObnorelPublic.SQL2.GetArrayList(selectDatesSQLcmd)

            Dim createdBackupTables As Boolean = False
            Dim CREATE_SELECT_DELETE_SQLcmd As Text.StringBuilder
            Dim tmp_tableName, tmpWhere As String
            Dim tmp_text As String
            For Each distinctDate As Date In ar_DISTINCT_DATES
                ' One table per day, named by the prefix plus the day as yyyy_MM_dd, which the
                ' drop step below parses back.
                tmp_text = TABLE_POLL_INCOMING_BACKUP_PREFIX & String.Format("{0:yyyy_MM_dd}", distinctDate)
                tmpWhere = String.Format("TABLE_SCHEMA='{0}' AND TABLE_NAME='{1}'", DB_NAME, tmp_text)
                ' If a table already exists for a day, that day's rows stay in the main table
                ' untouched.
                If HelpersObnorelPublic.SQL2.SELECT_COUNT_FROM_TABLE("INFORMATION_SCHEMA.TABLES", tmpWhere) > 0 Then
                    ''BACKUP TABLE ALREADY EXISTS, MANUAL ACTION REQUIRED
                Else
                    ''CREATE BACKUP TABLE
                    Dim createTableSQLcmd As New Text.StringBuilder
                    ' CREATE TABLE LIKE copies the structure, indexes included, but no rows.
                    createTableSQLcmd.AppendFormat("CREATE TABLE `{0}` LIKE `{1}`;", tmp_text, TABLE_POLL_INCOMING)
                    HelpersObnorelPublic.SQL2.ExecuteCommand(createTableSQLcmd)

                    CREATE_SELECT_DELETE_SQLcmd = New Text.StringBuilder
                    With CREATE_SELECT_DELETE_SQLcmd
                        ' Copy and delete go out as one batch, so a day's rows leave the main
                        ' table only in the command that copied them. If the batch fails, the
                        ' empty table created above remains and later runs take the existing-table
                        ' branch for that day.
                        .AppendFormat("INSERT INTO {0} (SELECT * FROM {1} WHERE DATE(CreatedDate)='{2:yyyy-MM-dd}');", tmp_text, TABLE_POLL_INCOMING, distinctDate)
                        .AppendLine()
                        .AppendFormat("DELETE FROM {0} WHERE DATE(CreatedDate)='{1:yyyy-MM-dd}';", TABLE_POLL_INCOMING, distinctDate)
                        .AppendLine()
                    End With
                    If HelpersObnorelPublic.SQL2.ExecuteCommand(CREATE_SELECT_DELETE_SQLcmd) Then
                        createdBackupTables = True
                        sbLOG.Append(CREATE_SELECT_DELETE_SQLcmd)
                        sbLOG.AppendLine()
                    End If
                End If
            Next

            ' Repair and optimize run once, only when at least one day was moved; OPTIMIZE
            ' reclaims the space freed by the deletes.
            If createdBackupTables Then
                tmp_text = String.Format("REPAIR TABLE {0} EXTENDED;", TABLE_POLL_INCOMING)
                HelpersObnorelPublic.SQL2.ExecuteCommand(tmp_text)
                sbLOG.AppendLine(tmp_text)

                tmp_text = String.Format("OPTIMIZE TABLE {0};", TABLE_POLL_INCOMING)
                HelpersObnorelPublic.SQL2.ExecuteCommand(tmp_text)
                sbLOG.AppendLine(tmp_text)
            End If


            ''================================================================================================================================
            ''================================================================================================================================
            Dim ar_DROP_BACKUP_TABLES As New ArrayList
            Dim ar_FOUND_BACKUP_TABLES As ArrayList
            Dim CHECK_TABLES_SQLcmd As New System.Text.StringBuilder
            CHECK_TABLES_SQLcmd.AppendFormat("SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA='{0}'", DB_NAME)
            ' In LIKE, "_" matches any single character, so the prefix pattern can also match
            ' names that differ at underscore positions.
            CHECK_TABLES_SQLcmd.AppendFormat(" AND TABLE_NAME LIKE '{0}%'", TABLE_POLL_INCOMING_BACKUP_PREFIX)

            ar_FOUND_BACKUP_TABLES = HelpersObnorelPublic.SQL2.GetArrayList(CHECK_TABLES_SQLcmd)
            sbLOG.Append(CHECK_TABLES_SQLcmd)
            sbLOG.AppendLine()
            For Each obj In ar_FOUND_BACKUP_TABLES
                tmp_tableName = CStr(obj)
                tmp_text = tmp_tableName.Substring(TABLE_POLL_INCOMING_BACKUP_PREFIX.Length)
                Dim backupTableDate As Date
                ' A suffix not in yyyy_MM_dd form makes ParseExact throw, which jumps to the Catch
                ' and skips dropping for every table in this run.
                backupTableDate = Date.ParseExact(tmp_text, "yyyy_MM_dd", Nothing)
                ' Strictly older than 15 days: with today as D, a table for D-16 is dropped and
                ' one for D-15 is kept.
                If backupTableDate < Today.AddDays(-15) Then
                    ar_DROP_BACKUP_TABLES.Add(tmp_tableName)
                End If
            Next
            If ar_DROP_BACKUP_TABLES.Count = 0 Then
                sbLOG.AppendLine("no poll incoming backup tables to drop")
            Else
                ' All old tables go in a single DROP statement with a comma-separated list, and IF
                ' EXISTS avoids errors for tables removed meanwhile.
                tmp_tableName = String.Format("DROP TABLE IF EXISTS {0}",
                                              HelpersObnorelPublic.Common.ArrayToString(ar_DROP_BACKUP_TABLES, ", "))
                HelpersObnorelPublic.SQL2.ExecuteCommand(tmp_tableName)
                sbLOG.AppendLine("poll incoming backup tables to drop count: " & ar_DROP_BACKUP_TABLES.Count)
                sbLOG.AppendLine(tmp_tableName)
            End If

        Catch ex As Exception
            ' Walks the inner-exception chain so the log keeps the root cause, not only the outer
            ' message.
            Do
                sbLOG.AppendLine(ex.Message)
                ex = ex.InnerException
            Loop Until (ex Is Nothing)
        End Try

        sbLOG.AppendLine("#ENDING CollectAndClearIncomingPolls()")
        sbLOG.AppendLine(Format(Now(), "yyyy-MM-dd hh:mm:ss"))
        sbLOG.AppendLine()

        Dim fName As String
        fName = String.Format("collectandclearincomingpolls_{0:yyyy_MM_dd_HH_mm_ss}.log", Now())
        ' The log is written even when the run failed, with a file name accurate to the second.
        Dim fNmPath As String = System.IO.Path.Combine("C:\NinjaAutoprovAppData\", "logs", "global", fName)
        HelpersObnorelPublic.InOut.WriteTextData(fNmPath, sbLOG.ToString(), Nothing)
    End Sub

    Private Sub RemoveTerminatedLicenses()
        ' Delegates entirely to the query layer; the repeating timer lives in DoBgTask.
        Queries2.ShopLicenses.BG_TASK_RemoveTerminatedLicenses()
    End Sub

End Class
