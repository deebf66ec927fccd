Imports System.Net
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The licence screens of the softphone (005): license.aspx, the splash and the settings editor.</summary>
Public Class LicenseScreensTests

    ''' <summary>
    ''' Every page these tests request lives under this path.
    ''' </summary>
    Private Const Pages As String = "/licensing/calranex-v3-mia/"

    ''' <summary>A key of a new scheme for the customer; answers the scheme.</summary>
    Private Shared Function NewKey(key As String, customer As String, isTest As Boolean, isActive As Boolean, validUntil As DateTime) As String
        ' Each key gets a new scheme, so a page sees only this key. LicenseCounter is 5, and the
        ' function returns the scheme, not the key.
        Dim scheme = Guid.NewGuid.ToString("N")
        Site.Sql("INSERT INTO ninja_keys_license_codes (GUID, SchemeGUID, LicenseKey, LicenseCounter, CustomerNumber, IsTestKey, IsActive, ValidUntil) VALUES (UUID(), @p0, @p1, 5, @p2, @p3, @p4, @p5)",
                 scheme, key, customer, isTest, isActive, validUntil)
        Return scheme
    End Function

    Private Shared Function Query(scheme As String, phone As String, customer As String, window As String) As String
        ' sessionId is "S-" plus the phone, which the splash test repeats to compute the hidden
        ' field. Values are not escaped, so callers pass URL-safe ids.
        Return $"?id={scheme}&licid={phone}&cunr={customer}&sessionId=S-{phone}&parentWindow={window}"
    End Function

    Private Shared Function Page(name As String, scheme As String, phone As String, customer As String) As String
        ' Page always sends the configure window, which goes straight to the screen named.
        Return Site.Body(Site.Get(Pages & name & Query(scheme, phone, customer, "AADC_IPPHONE_CONFIGURE")))
    End Function

    Private Shared Function IsRegistered(key As String, phone As String) As Boolean
        ' Registered means exactly one row for this key and phone with status 0.
        Return Convert.ToInt64(Site.Sql("SELECT COUNT(*) FROM ninja_keys_license_codes_phoneids WHERE LicenseKey=@p0 AND PhoneId=@p1 AND PhoneStatus=0", key, phone)) = 1
    End Function

    Private Shared Function NewId() As String
        Return Guid.NewGuid.ToString("N").Substring(0, 20).ToUpper
    End Function

    ''' <summary>The session id encrypted with itself (AES-256-CBC, key SHA-256, IV MD5 of it), as the hidden field holds it.</summary>
    Private Shared Function SessionSelfEncrypted(sessionId As String) As String
        Dim plain = Text.Encoding.UTF8.GetBytes(sessionId)
        Using aes = System.Security.Cryptography.Aes.Create()
            aes.Key = SHA256.Create().ComputeHash(plain) : aes.IV = MD5.Create().ComputeHash(plain)
            ' Key, IV and plaintext are all the session id's UTF-8 bytes, and the result is
            ' base64.
            Return Convert.ToBase64String(aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length))
        End Using
    End Function

    <Fact>
    Public Sub LicensePageRedirectsByParentWindow()
        Dim q = Query("s", "p", "c", "AADC_IPPHONE_CONFIGURE")
        Dim response = Site.Get(Pages & "license.aspx" & q)
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        ' The redirect keeps the query exactly as it was sent.
        Assert.Equal(Pages & "license_TfrmLicenseSplash.aspx" & q, response.Headers.Location.OriginalString)

        q = Query("s", "p", "c", "AADC_SETTINGS")
        Assert.Equal(Pages & "license_TfrmSettingsEditor.aspx" & q, Site.Get(Pages & "license.aspx" & q).Headers.Location.OriginalString)

        ' Any other parent window gets a 200 with an empty form1 that holds only the hidden-field
        ' div.
        response = Site.Get(Pages & "license.aspx" & Query("s", "p", "c", "Softphone"))
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Matches("<form [^>]*id=""form1"">\s*<div class=""aspNetHidden"">[\s\S]*</div>\s*</form>", Site.Body(response))
    End Sub

    <Fact>
    Public Sub SplashWithoutUsableKeyRequestsATrialOnContinue()
        Dim phone = NewId(), customer = "C-" & NewId()
        ' A fresh GUID scheme has no key, so the splash has nothing usable and offers a trial.
        Dim response = Site.Get(Pages & "license_TfrmLicenseSplash.aspx" & Query(Guid.NewGuid.ToString("N"), phone, customer, "AADC_IPPHONE_CONFIGURE"))
        Dim body = Site.Body(response)
        Assert.Equal("valid", response.Headers.GetValues("melvarex_provisioning").Single)
        ' The hidden field is checked against "S-" plus the phone, the session id that Query
        ' builds.
        Assert.Contains($"name=""hid_SoftphoneSession"" value=""{SessionSelfEncrypted("S-" & phone)}""", body)
        Assert.DoesNotContain("div_trialCountdown_wrapper", body)
        Assert.Contains($"CustomerNumber:'{customer}'", body)
        ' The scripts and styles it registers are served (the clipboard script and font icons are not shipped).
        For Each file In Regex.Matches(body, "(?:src|href)=""(/[^""]+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value)
            If Not file.Contains("clipboard") AndAlso Not file.Contains("font-awesome") Then Assert.Equal(HttpStatusCode.OK, Site.Get(file).StatusCode)
        Next

        ' Continue: the trial handler with the page's query answers the JSON the page shows in span_check.
        Dim url = Regex.Match(body, "url: '(/licensing/handlers/license_activate_new_trial\.ashx\?[^']*)'").Groups(1).Value
        Assert.Contains("fn_ajax_activateNewTrial();", body)
        Dim answer = Site.Body(Site.Get(url.Replace("\u0026", "&") & "&form_data=" & Uri.EscapeDataString($"{{""CustomerNumber"":""{customer}""}}")))
        ' Only the shape is checked: a JSON object starting with Error and holding a numeric
        ' ResponseStatus.
        Assert.Matches("^\{""Error"":.*""ResponseStatus"":\d+", answer)

        ' A "basic_" customer never uses its real key, even an active one: it is asked for a trial too.
        Dim key = NewId()
        ' The key is active and valid for 10 more days; only the "basic_" customer prefix makes
        ' the page ignore it.
        Dim scheme = NewKey(key, "basic_" & customer, False, True, Today.AddDays(10))
        body = Page("license_TfrmLicenseSplash.aspx", scheme, phone, "basic_" & customer)
        Assert.Contains($"CustomerNumber:'basic_{customer}'", body)
        Assert.False(IsRegistered(key, phone))
    End Sub

    <Fact>
    Public Sub SplashRegistersThePhoneOnAnActiveKey()
        ' Adding 13 hours makes the time part of the countdown date differ from midnight.
        Dim phone = NewId(), key = NewId(), validUntil = Today.AddDays(10).AddHours(13)
        Dim body = Page("license_TfrmLicenseSplash.aspx", NewKey(key, "T-" & key, True, True, validUntil), phone, "T-" & key)
        Assert.Contains("Testphase endet in:", body)
        ' The quoted parts of the format are literal, so the expected text is the set_date call
        ' with year, month, day, hour, minute and second separated by commas.
        Assert.Contains(validUntil.ToString("'_fn_ak_countdown.set_date('yyyy, MM, dd, HH, mm, ss');'"), body)
        Assert.DoesNotContain("div_lic_real_ok", body)
        Assert.True(IsRegistered(key, phone))

        key = NewId()
        ' The same phone is then shown with a real active key and must be registered on it as
        ' well.
        body = Page("license_TfrmLicenseSplash.aspx", NewKey(key, "R-" & key, False, True, Today.AddDays(10)), phone, "R-" & key)
        Assert.Contains("id=""div_lic_real_ok""", body)
        Assert.DoesNotContain("div_lic_real_nok", body)
        Assert.Contains("fn_ajax_registerPhone();", body)
        Assert.True(IsRegistered(key, phone))
    End Sub

    <Fact>
    Public Sub SplashShowsBasicForAnInactiveOrExpiredKey()
        ' The first case is an inactive key still valid 10 days ahead. The second is an active
        ' test key that expired yesterday.
        For Each state In {(IsTest:=False, IsActive:=False, Text:="Lizenz ist nicht mehr aktiv!"),
                           (IsTest:=True, IsActive:=True, Text:="Testlizenz ist abgelaufen")}
            Dim phone = NewId(), key = NewId()
            Dim body = Page("license_TfrmLicenseSplash.aspx", NewKey(key, "B-" & key, state.IsTest, state.IsActive, Today.AddDays(If(state.IsActive, -1, 10))), phone, "B-" & key)
            Assert.Contains(state.Text, body)
            Assert.Contains("id=""div_lic_basic_true""", body)
            Assert.DoesNotContain("div_lic_basic_false", body)
            ' Continue opens the go-to-basic section, whose button calls the set-basic handler; a silent call runs on load.
            Assert.Matches("\$\('#btn_continue'\)\.click\(function\(e\)\{\s*e\.preventDefault\(\);\s*showGotoBASIC\(\);", body)
            Assert.Contains("fn_ajax_setToBasic();", body)
            ' The pattern requires a set_basic ajax call wrapped in setTimeout with a 250 ms
            ' delay; the lookahead stops the match from running into another setTimeout.
            Assert.Matches("window\.setTimeout\(function\(\)\{ \$\.ajax\(\{\s*url: '/licensing/handlers/license_set_basic\.ashx\?[^']*',(?:(?!setTimeout)[\s\S])*\}, 250\);", body)
            Assert.False(IsRegistered(key, phone))
        Next
    End Sub

    <Fact>
    Public Sub SettingsEditorShowsPlusTrialOrBasic()
        Dim phone = NewId(), key = NewId()
        Dim body = Page("license_TfrmSettingsEditor.aspx", NewKey(key, "R-" & key, False, True, Today.AddDays(10)), phone, "R-" & key)
        Assert.Contains("Eldatro Softphone Plus", body)
        ' The copy span splits "Phone" around its "o" and carries the customer number and key as
        ' data attributes.
        Assert.Contains($"Ph<span id=""lnk_copy"" data-cu=""R-{key}"" data-lkey=""{key}"">o</span>ne-ID: {phone}", body)
        Assert.DoesNotContain("div_trialCountdown_wrapper", body)

        key = NewId()
        Dim validUntil = Today.AddDays(5).AddHours(8)
        body = Page("license_TfrmSettingsEditor.aspx", NewKey(key, "T-" & key, True, True, validUntil), phone, "T-" & key)
        Assert.Contains("TRIAL-Modus", body)
        Assert.Contains(validUntil.ToString("'_fn_ak_countdown.set_date('yyyy, MM, dd, HH, mm, ss');'"), body)
        Assert.True(IsRegistered(key, phone))

        ' A random scheme has no key, so the page shows the basic version with the plain phone id
        ' and no copy link.
        body = Page("license_TfrmSettingsEditor.aspx", Guid.NewGuid.ToString("N"), phone, "N-" & key)
        Assert.Contains("BASIC-Version", body)
        Assert.Contains($"Phone-ID: {phone}", body)
        Assert.DoesNotContain("lnk_copy""", body)
        Assert.DoesNotContain("div_trialCountdown_wrapper", body)
    End Sub

End Class
