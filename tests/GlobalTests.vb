Imports System.Net
Imports System.Security.Cryptography
Imports Xunit

''' <summary>
''' Drives the site's pages over HTTP and seeds or reads the database directly through Site.Sql.
''' Each test makes its own GUID-named rows, keys and tables so runs do not collide.
''' </summary>
Public Class GlobalTests

    ''' <summary>
    ''' Each byte becomes two lower-case hex digits: a 16-byte MD5 gives 32 characters and a 32-byte
    ''' SHA-256 gives 64.
    ''' </summary>
    Private Shared Function Hex(hash As Byte()) As String
        Return String.Concat(hash.Select(Function(b) b.ToString("x2")))
    End Function

    ''' <summary>AES-256-CBC as the server uses it: key and IV text as UTF-8 bytes, zero-filled to size.</summary>
    Private Shared Function Aes(key As String, iv As String) As SymmetricAlgorithm
        Dim algorithm = System.Security.Cryptography.Aes.Create()
        Dim keyBytes = Text.Encoding.UTF8.GetBytes(key), ivBytes = Text.Encoding.UTF8.GetBytes(iv)
        ' ReDim Preserve cuts or zero-pads to 32 key bytes and 16 IV bytes. A 5-character key
        ' keeps its 5 bytes and gains 27 zeros; a 40-character one loses its last 8.
        ReDim Preserve keyBytes(31) : ReDim Preserve ivBytes(15)
        algorithm.Key = keyBytes : algorithm.IV = ivBytes
        Return algorithm
    End Function

    Private Shared Function Decrypt(data As Byte(), key As String, iv As String) As String
        ' TransformFinalBlock also strips the padding the cipher's default mode adds, and the
        ' result is read as UTF-8 text.
        Return Text.Encoding.UTF8.GetString(Aes(key, iv).CreateDecryptor().TransformFinalBlock(data, 0, data.Length))
    End Function

    <Fact>
    Public Sub PingAnswersTheEmptyPage()
        Dim response = Site.Get("/ping.aspx")
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Equal("<!DOCTYPE html><html xmlns=""http://www.w3.org/1999/xhtml""><body></body></html>", Site.Body(response))
    End Sub

#Region "quickvalidation.aspx"
    ''' <summary>
    ''' aprParams are name/value pairs read two at a time, so an odd count indexes past the array's
    ''' end. Each scheme is active with 30 trial days, and each pair becomes a row with ParamType 0.
    ''' </summary>
    Private Shared Function NewScheme(ParamArray aprParams As String()) As String
        Dim scheme = Guid.NewGuid.ToString("N")
        Site.Sql("INSERT INTO terzbautoprov_schemes (GUID, active, trialDays) VALUES (@p0, 1, 30)", scheme)
        For i = 0 To aprParams.Length - 1 Step 2
            Site.Sql("INSERT INTO terzbautoprov_schemes_params (SchemeGUID, ParamType, Name, Value) VALUES (@p0, 0, @p1, @p2)", scheme, aprParams(i), aprParams(i + 1))
        Next
        Return scheme
    End Function

    ''' <summary>Calls quickvalidation as the softphone does and answers the XML, decrypted where it came encrypted.</summary>
    Private Shared Function QuickValidation(scheme As String, importKey As String, data As String, Optional encrypted As Boolean = True) As XDocument
        Dim sessionId = Guid.NewGuid.ToString("N")
        ' The IV is the first 16 hex characters of MD5(sessionId). The key is the 32-character hex
        ' MD5 of iv & importKey. As ASCII hex they are exactly 16 and 32 UTF-8 bytes, so Aes fills
        ' both without padding.
        Dim iv = Hex(MD5.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(sessionId))).Substring(0, 16)
        Dim key = Hex(MD5.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(iv & importKey)))
        Dim plain = Text.Encoding.UTF8.GetBytes(data)
        ' The data is encrypted and Base64-encoded, then escaped for the URL because Base64 can
        ' contain '+', '/' and '='.
        Dim str = Convert.ToBase64String(Aes(key, iv).CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length))
        Dim body = Site.Body(Site.Get($"/quickvalidation.aspx?sessionid={sessionId}&sch={scheme}&str={Uri.EscapeDataString(str)}"))
        ' Pass encrypted:=False when the request asks for clear XML; otherwise the body is Base64
        ' of cipher text under the same key and IV.
        Return XDocument.Parse(If(encrypted, Decrypt(Convert.FromBase64String(body), key, iv), body))
    End Function

    Private Shared Function Template(name As String, content As String) As String
        ' The scheme stores the Windows path the server reads, so that path is returned. The file
        ' itself is written where Site.HostPath puts it.
        Dim windowsPath = "C:\NinjaAutoprovAppData\licensexml\" & name
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Site.HostPath(windowsPath)))
        IO.File.WriteAllText(Site.HostPath(windowsPath), content)
        Return windowsPath
    End Function

    Private Const StoreXml As String = "<Store><License><ActivationID/><CustomerNumber/><TimeBomb/></License><System><IsDemoVersion/></System></Store>"

    <Fact>
    Public Sub QuickValidationRegistersThePhoneAndAnswersTheFilledLicenceEncrypted()
        ' Gives the scheme its import key and the path of its licence XML template; both are
        ' needed for the successful path.
        Dim scheme = NewScheme("\WebApp\XMLImportKey", "import-key", "\CompilerValue\License\Wizard\LicenseXML", Template("qv.xml", StoreXml))
        Dim key = Guid.NewGuid.ToString("N").Substring(0, 20).ToUpper, phone = "PHONE-" & Guid.NewGuid.ToString("N")
        ' One licence slot, customer number C-77 and a ValidUntil ten days ahead: enough for the
        ' phone to register and the licence to count as valid.
        Site.Sql("INSERT INTO ninja_keys_license_codes (GUID, SchemeGUID, LicenseKey, LicenseCounter, CustomerNumber, ValidUntil) VALUES (UUID(), @p0, @p1, 1, 'C-77', @p2)", scheme, key, Today.AddDays(10))

        ' tagstr carries the scheme GUID. The later cases show that a different value, or data
        ' that cannot be parsed, yields exception codes instead.
        Dim answer = QuickValidation(scheme, "import-key", $"aid={key};licid={phone};tagstr={scheme}")
        Assert.Equal(key, answer.Root.Element("License").Element("ActivationID").Value)
        Assert.Equal("C-77", answer.Root.Element("License").Element("CustomerNumber").Value)
        Assert.Equal("False", answer.Root.Element("System").Element("IsDemoVersion").Value)
        ' The phone must now be recorded under the key with PhoneStatus 0.
        Assert.Equal(1L, Convert.ToInt64(Site.Sql("SELECT COUNT(*) FROM ninja_keys_license_codes_phoneids WHERE LicenseKey=@p0 AND PhoneId=@p1 AND PhoneStatus=0", key, phone)))

        ' A deactivated key answers as demo.
        Site.Sql("UPDATE ninja_keys_license_codes SET IsActive=0 WHERE LicenseKey=@p0", key)
        ' The same phone and key are asked again after IsActive is cleared; only IsDemoVersion is
        ' expected to change.
        answer = QuickValidation(scheme, "import-key", $"aid={key};licid={phone};tagstr={scheme}")
        Assert.Equal("True", answer.Root.Element("System").Element("IsDemoVersion").Value)
    End Sub

    <Fact>
    Public Sub QuickValidationTestKeyUsesTheCustomersTemplateAndAnswersInClear()
        Dim path = Template("qvtest.xml", StoreXml)
        ' A second template named after the customer number sits next to the scheme's one. The
        ' Variant element proves the answer was built from the customer's file.
        Template("qvtest_ZZZZZZZZ.xml", StoreXml.Replace("<System>", "<System><Variant>customer</Variant>"))
        Dim scheme = NewScheme("\WebApp\XMLImportKey", "k2", "\CompilerValue\License\Wizard\LicenseXML", path)

        ' responseclearxml=1 makes the page answer plain XML, so the helper is told not to
        ' decrypt.
        Dim answer = QuickValidation(scheme, "k2", $"aid=00000000000000000000;licid=P1;customernumber=ZZZZZZZZ;tagstr={scheme};responseclearxml=1", encrypted:=False)
        Assert.Equal("customer", answer.Root.Element("System").Element("Variant").Value)
        Assert.Equal("00000000000000000000", answer.Root.Element("License").Element("ActivationID").Value)
        Assert.Equal("False", answer.Root.Element("System").Element("IsDemoVersion").Value)
    End Sub

    ''' <summary>
    ''' Codes are joined in document order, so an expected "3581,3481" checks both the codes and
    ''' their order.
    ''' </summary>
    Private Shared Function ExceptionCodes(answer As XDocument) As String
        Return String.Join(",", answer.Root.Element("Exceptions").Elements("Exception").Select(Function(e) e.Attribute("code").Value))
    End Function

    <Fact>
    Public Sub QuickValidationAnswersItsErrorsAsExceptionsXml()
        ' Without session id or scheme there is no key yet: the answer is encrypted with the empty one.
        Dim body = Site.Body(Site.Get("/quickvalidation.aspx?sch=x&n=" & Guid.NewGuid.ToString("N")))
        ' A request without session id answers 1075, one without scheme 1063, an unknown or
        ' inactive scheme 1091, and a scheme without any parameters 1095.
        Assert.Equal("1075", ExceptionCodes(XDocument.Parse(Decrypt(Convert.FromBase64String(body), "", ""))))
        body = Site.Body(Site.Get("/quickvalidation.aspx?sessionid=" & Guid.NewGuid.ToString("N")))
        Assert.Equal("1063", ExceptionCodes(XDocument.Parse(Decrypt(Convert.FromBase64String(body), "", ""))))
        body = Site.Body(Site.Get($"/quickvalidation.aspx?sessionid=s&sch={Guid.NewGuid:N}"))
        Assert.Equal("1091", ExceptionCodes(XDocument.Parse(Decrypt(Convert.FromBase64String(body), "", ""))))
        Dim inactive = NewScheme("\WebApp\XMLImportKey", "k")
        Site.Sql("UPDATE terzbautoprov_schemes SET active=0 WHERE GUID=@p0", inactive)
        body = Site.Body(Site.Get($"/quickvalidation.aspx?sessionid=s&sch={inactive}"))
        Assert.Equal("1091", ExceptionCodes(XDocument.Parse(Decrypt(Convert.FromBase64String(body), "", ""))))
        body = Site.Body(Site.Get($"/quickvalidation.aspx?sessionid=s&sch={NewScheme()}"))
        Assert.Equal("1095", ExceptionCodes(XDocument.Parse(Decrypt(Convert.FromBase64String(body), "", ""))))

        Dim scheme = NewScheme("\WebApp\XMLImportKey", "k")
        ' With a valid scheme and key, missing aid plus a foreign tagstr raises two codes at once,
        ' while data sent Base64-encoded inside the cipher raises 3483.
        Assert.Equal("3581,3481", ExceptionCodes(QuickValidation(scheme, "k", "licid=P;tagstr=other")))
        Assert.Equal("3483", ExceptionCodes(QuickValidation(scheme, "k", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes($"aid=A;tagstr={scheme}")))))
        ' All fields are well formed but the scheme has no template parameter, giving 5121.
        Assert.Equal("5121", ExceptionCodes(QuickValidation(scheme, "k", $"aid=A;licid=P;tagstr={scheme}")))
        ' Each broken template gets its own scheme: a missing file, unparseable XML, no License
        ' element and no IsDemoVersion element each map to one code.
        For Each wrong In {(Code:="5125", Path:="C:\NinjaAutoprovAppData\licensexml\missing.xml"),
                           (Code:="5129", Path:=Template("broken.xml", "<Store>")),
                           (Code:="5351", Path:=Template("nolicense.xml", "<Store><System><IsDemoVersion/></System></Store>")),
                           (Code:="5355", Path:=Template("nodemo.xml", "<Store><License/></Store>"))}
            scheme = NewScheme("\WebApp\XMLImportKey", "k", "\CompilerValue\License\Wizard\LicenseXML", wrong.Path)
            Assert.Equal(wrong.Code, ExceptionCodes(QuickValidation(scheme, "k", $"aid=A;licid=P;tagstr={scheme}")))
        Next
    End Sub
#End Region

    <Fact>
    Public Sub PollRequestsAreThrottledForFiveSecondsAndReachTheirStandIns()
        ' A fresh mac per run, so the five-second throttle is not already held by an earlier run.
        Dim query = "/devices/poll.aspx?mac=" & Guid.NewGuid.ToString("N")
        Assert.DoesNotContain("wait x seconds", Site.Body(Site.Get(query & "&sessionid=a")))
        ' Substring(9) drops "/devices/", so the LIKE finds the stored PathAndQuery whatever path
        ' prefix the routing keeps.
        Assert.Equal(1L, Convert.ToInt64(Site.Sql("SELECT COUNT(*) FROM terzbautoprov_poll_incoming WHERE PathAndQuery LIKE @p0", "%" & query.Substring(9) & "%")))
        ' The session id does not count: the same path and query again is turned away.
        Assert.Contains("wait x seconds for next request please", Site.Body(Site.Get(query & "&sessionid=b")))
        ' Six seconds lets the five-second window lapse with a margin before the same query is
        ' sent again.
        Threading.Thread.Sleep(6000)
        Assert.DoesNotContain("wait x seconds", Site.Body(Site.Get(query)))

        ' These routed pages only need to answer 200.
        For Each page In {"message.aspx", "phonecall.aspx", "webphoneapi.aspx"}
            Assert.Equal(HttpStatusCode.OK, Site.Get("/" & page).StatusCode)
        Next
    End Sub

    <Fact>
    Public Sub SvcHandsATokenAndThenTheEncryptedPollBuffer()
        Dim mac = Guid.NewGuid.ToString("N")
        ' Puts a request with a known mac into the buffer that the svc command lists.
        Site.Get("/poll2.aspx?mac=" & mac)
        Dim secret = Hex(SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes("YOUR_SHARED_SECRET_HERE")))
        ' The secret is 64 hex characters. The key is characters 0 to 31 and the IV characters 31
        ' to 46, so the two share character 31. The first answer, without a token, holds only the
        ' token.
        Dim token = Decrypt(Site.Get("/svc.aspx?cmd=ShowBufferHttpIncomingRequests").Content.ReadAsByteArrayAsync().Result, secret.Substring(0, 32), secret.Substring(31, 16))
        Assert.Matches("^_[0-9a-f]{32}$", token)

        Dim path = "/svc.aspx?cmd=ShowBufferHttpIncomingRequests&token=" & token
        ' The buffer itself is encrypted under a secret derived from the shared text followed by
        ' the token, so each token gives its own key.
        secret = Hex(SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes("YOUR_SHARED_SECRET_HERE" & token)))
        Dim list = Decrypt(Site.Get(path).Content.ReadAsByteArrayAsync().Result, secret.Substring(0, 32), secret.Substring(31, 16))
        Assert.Contains("/poll2.aspx?mac=" & mac, list)
        ' The token is used up; an unknown one gets nothing either.
        Assert.Empty(Site.Get(path).Content.ReadAsByteArrayAsync().Result)
        Assert.Empty(Site.Get("/svc.aspx?cmd=ShowBufferHttpIncomingRequests&token=_unknown").Content.ReadAsByteArrayAsync().Result)
    End Sub

    <Fact>
    Public Sub TempPagesRedirectWithTheQueryLessTheSessionId()
        ' A 302 whose target keeps the query minus sessionid; a query without one, as for temp13,
        ' passes unchanged.
        Dim response = Site.Get("/temp02.aspx?sessionid=abc&a=1")
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Assert.EndsWith("/license2.aspx?a=1", response.Headers.Location.ToString)
        response = Site.Get("/temp13.aspx?b=2")
        Assert.EndsWith("/yoda.aspx?b=2", response.Headers.Location.ToString)
    End Sub

    <Fact>
    Public Sub CollectAndClearIncomingPollsMovesOldPollsIntoDayTablesAndDropsOldBackups()
        Dim day = Today.AddDays(-3)
        ' The backup table is named after the row's day as yyyy_MM_dd. The backup is dropped first
        ' so its count comes only from this run. The 20-day-old table is created so the job has an
        ' old backup to drop.
        Dim backup = $"terzbautoprov_poll_incoming_bkp_{day:yyyy_MM_dd}", stale = $"terzbautoprov_poll_incoming_bkp_{Today.AddDays(-20):yyyy_MM_dd}"
        Site.Sql($"DROP TABLE IF EXISTS {backup}")
        Site.Sql($"CREATE TABLE IF NOT EXISTS {stale} LIKE terzbautoprov_poll_incoming")
        Dim marker = Guid.NewGuid.ToString("N")
        ' One row from three days ago and one from now: only rows before today are expected to
        ' leave terzbautoprov_poll_incoming.
        Site.Sql("INSERT INTO terzbautoprov_poll_incoming (PathAndQuery, CreatedDate) VALUES (@p0, @p1), ('today', NOW())", marker, day.AddHours(10))

        Dim response = Site.Get("/doCollectAndClearIncomingPolls.aspx")
        Assert.Contains("done", Site.Body(response))
        Assert.Equal(1L, Convert.ToInt64(Site.Sql($"SELECT COUNT(*) FROM {backup} WHERE PathAndQuery=@p0", marker)))
        Assert.Equal(0L, Convert.ToInt64(Site.Sql("SELECT COUNT(*) FROM terzbautoprov_poll_incoming WHERE CreatedDate < CURDATE()")))
        Assert.Equal(0L, Convert.ToInt64(Site.Sql("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME=@p0", stale)))
        ' The job must also leave a log file in the logs\global folder.
        Assert.NotEmpty(IO.Directory.GetFiles(Site.HostPath("C:\NinjaAutoprovAppData\logs\global"), "collectandclearincomingpolls_*.log"))
    End Sub

    <Fact>
    Public Sub BackgroundTasksWithShortTimersRunFromTheStartedSite()
        ' The phone licence sync takes its timer from the settings, the master licence check from the
        ' licence: both set to one minute. The master check's stand-in refuses.
        Dim results = IO.Path.Combine(Site.RunDir, "data", "sync_results_" & Guid.NewGuid.ToString("N"))
        Dim configFile = IO.Path.Combine(Site.SiteDir, "App_Data", "config.xml")
        IO.File.WriteAllText(configFile, $"<Config><ServerSyncs><ServerSync><Type>PhoneLicenses</Type><IsBgTask>true</IsBgTask><BgTaskTimerInMinutes>1</BgTaskTimerInMinutes><SaveXmlResults>true</SaveXmlResults><XmlResultsFolder>{results}</XmlResultsFolder></ServerSync></ServerSyncs></Config>")
        ' STANDIN_URL overrides where the master licence check points; otherwise the local port
        ' 8091 is used.
        Dim standIn = If(Environment.GetEnvironmentVariable("STANDIN_URL"), "http://127.0.0.1:8091/")
        Site.UseLicense(Sub(lic)
                            Dim check = lic.Element("MasterLicenseOnlineCheck")
                            check.Element("Enabled").Value = "true"
                            check.Element("URL").Value = standIn & "masterlicensecheck.aspx?check"
                            check.Element("TimerMinutes").Value = "1"
                            check.Element("MaxFailuresEnabled").Value = "1"
                        End Sub)
        Try
            Dim licenseFile = IO.Path.Combine(Site.SiteDir, "App_Data", "license.xml")
            Dim rewritten As XElement = Nothing
            For i = 1 To 150
                ' Requests keep coming as on a site in use: the expired timer is noticed on the next one.
                Site.Get("/any.aspx")
                Threading.Thread.Sleep(1000)
                rewritten = XDocument.Load(licenseFile).Root
                ' Loops until both effects show or 150 one-second rounds pass. Either effect alone
                ' is not enough to stop.
                If rewritten.Element("forceIsDemo").Value = "true" AndAlso IO.Directory.Exists(results) AndAlso IO.Directory.GetFiles(results).Length > 0 Then Exit For
            Next
            ' The check may have run more than once while the sync was awaited.
            Assert.True(CInt(rewritten.Element("MasterLicenseOnlineCheck").Element("FailuresCounter").Value) >= 1)
            Assert.Equal("true", rewritten.Element("forceIsDemo").Value)
            Assert.Equal("SyncResults", XDocument.Load(IO.Directory.GetFiles(results, "sync_result_*.xml").Single()).Root.Name.LocalName)
        Finally
            ' Removes the extra config and restores the default licence even when an assertion
            ' fails, so later tests see the usual settings.
            IO.File.Delete(configFile)
            Site.UseLicense(Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub RemoveTerminatedLicensesDeletesTheKeysWhoseTerminationDayHasCome()
        ' Its timer (two hours) is fixed: the work runs through the member Global calls for it, on the
        ' site's database connection.
        Dim scheme = Guid.NewGuid.ToString("N")
        ' Three keys: one terminated yesterday, one terminating tomorrow, and one with 1899-12-31,
        ' the value the task's condition "> '1899-12-31'" treats as not terminated.
        For Each key In {(Name:="past", Termination:=Now.AddDays(-1)), (Name:="future", Termination:=Now.AddDays(1)), (Name:="none", Termination:=New Date(1899, 12, 31))}
            Site.Sql("INSERT INTO ninja_keys_license_codes (GUID, SchemeGUID, LicenseKey, DateOfTermination) VALUES (UUID(), @p0, @p1, @p2)", scheme, key.Name, key.Termination)
        Next
        ' Sets up HttpContext.Current, with AppDbConnections read from the site's config.ini,
        ' before the task runs outside any request.
        HttpContext.Current = New HttpContext(New HttpRequest("", Site.Url & "/", ""), New HttpResponse(IO.TextWriter.Null))
        HttpContext.Current.Application("AppDbConnections") = HelpersObnorelPublic.SQL2.ReadConfigIni(IO.Path.Combine(Site.SiteDir, "App_Data", "config.ini"))
        Queries2.ShopLicenses.BG_TASK_RemoveTerminatedLicenses()
        Dim deleted = Function(key As String) Convert.ToInt64(Site.Sql("SELECT Deleted FROM ninja_keys_license_codes WHERE SchemeGUID=@p0 AND LicenseKey=@p1", scheme, key))
        ' Only "past" meets both conditions: after 1899-12-31 and at or before NOW(). "future"
        ' fails the second condition and "none" the first.
        Assert.Equal({1L, 0L, 0L}, {deleted("past"), deleted("future"), deleted("none")})
    End Sub

    <Fact>
    Public Sub SecondaryServerReadsThePrimarysDatabaseNamedByServerGuid()
        ' A second connection for the primary server: its database holds a scheme that this server's lacks.
        Dim primary = Guid.NewGuid.ToString("N"), scheme = Guid.NewGuid.ToString("N")
        ' Dropping first means a database left over from an aborted run does not make CREATE fail.
        Site.Sql("DROP DATABASE IF EXISTS security_primary")
        Site.Sql("CREATE DATABASE security_primary")
        Dim schema = IO.File.ReadAllText(IO.Path.Combine(Site.SiteDir, "..", "..", "db", "schema.sql"))
        ' The schema script and the scheme insert run as one command after switching the
        ' connection to security_primary, so the scheme exists only in that database.
        Using connection = Site.Db(), command = New MySqlConnector.MySqlCommand(schema & vbLf & "INSERT INTO terzbautoprov_schemes (GUID, active, trialDays) VALUES (@scheme, 1, 30);", connection)
            connection.ChangeDatabase("security_primary")
            command.Parameters.AddWithValue("@scheme", scheme)
            command.ExecuteNonQuery()
        End Using
        Dim configIni = IO.Path.Combine(Site.SiteDir, "App_Data", "config.ini"), shipped = IO.File.ReadAllText(configIni)
        ' Appends a [primary] section whose serverid is the GUID the licence page later gets as
        ' server_guid. DB_PORT falls back to 3307, and the original text is written back in
        ' Finally.
        IO.File.WriteAllText(configIni, shipped & $"{vbLf}[primary]{vbLf}server=127.0.0.1{vbLf}port={If(Environment.GetEnvironmentVariable("DB_PORT"), "3307")}{vbLf}database=security_primary{vbLf}user=root{vbLf}serverid={primary}{vbLf}")
        Site.UseLicense(Sub(lic) lic.Element("serverType").Value = "Secondary")
        Try
            ' The licence page (a page with a session) loads the schemes from the primary's database;
            ' quick validation then knows the scheme and stops only at its missing import key (1095, not 1091).
            Site.Get($"/licensing/calranex-v3-mia/license.aspx?server_guid={primary}&id={scheme}")
            Dim body = Site.Body(Site.Get($"/quickvalidation.aspx?sessionid=s&sch={scheme}"))
            Assert.Equal("1095", ExceptionCodes(XDocument.Parse(Decrypt(Convert.FromBase64String(body), "", ""))))
        Finally
            IO.File.WriteAllText(configIni, shipped)
            Site.UseLicense(Nothing)
            Site.Sql("DROP DATABASE security_primary")
        End Try
    End Sub

End Class
