Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports Xunit

''' <summary>The softphone licence handlers of 001 (/licensing/handlers/*.ashx).</summary>
Public Class LicenseHandlersTests

    ''' <summary>The schemes the tests share: created once, then the site is restarted so that it loads them.</summary>
    Private Class Schemes
        Public Xml, Apr, Bare, MainOnly, Brand, NoCount, Child As String
    End Class

    ''' <summary>
    ''' Lazy runs CreateSchemes, and with it the site restart, once per test run, on the first test
    ''' that reads Value; later tests reuse the same seven schemes without another restart.
    ''' </summary>
    Private Shared ReadOnly Shared_ As New Lazy(Of Schemes)(AddressOf CreateSchemes)

    Private Shared Function Template(name As String) As String
        ' The scheme stores this Windows path, and Site.HostPath gives the place the test host
        ' writes it. The file holds only a "[name]" line and CRLF, so a test can tell which
        ' template a handler answered by its first line, e.g. "[trial.xky]".
        Dim windowsPath = "C:\NinjaAutoprovAppData\xky\" & name
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Site.HostPath(windowsPath)))
        IO.File.WriteAllText(Site.HostPath(windowsPath), $"[{name}]" & vbCrLf)
        Return windowsPath
    End Function

    ''' <summary>A scheme with its parameters as name/value pairs; names starting "lib:" are SDK library parameters.</summary>
    Private Shared Function NewScheme(trialDays As Integer, isBrand As Boolean, ParamArray params As String()) As String
        ' Each call makes a fresh 32-character GUID without dashes, so rows left by earlier runs
        ' never match the new scheme.
        Dim scheme = Guid.NewGuid.ToString("N")
        Site.Sql("INSERT INTO terzbautoprov_schemes (GUID, active, isBrand, trialDays) VALUES (@p0, 1, @p1, @p2)", scheme, isBrand, trialDays)
        ' Parameters come as name/value pairs, so the name is at the even index and the value at
        ' the next one; the array must have an even length.
        For i = 0 To params.Length - 1 Step 2
            Dim isLib = params(i).StartsWith("lib:")
            ' A "lib:" name is saved as ParamType 1 with the prefix removed; any other name is
            ' saved as ParamType 0.
            Site.Sql("INSERT INTO terzbautoprov_schemes_params (SchemeGUID, ParamType, Name, Value) VALUES (@p0, @p1, @p2, @p3)", scheme, If(isLib, 1, 0), params(i).Replace("lib:", ""), params(i + 1))
        Next
        Return scheme
    End Function

    Private Shared Function CreateSchemes() As Schemes
        ' The main template parameter, shared by every scheme below except Xml and Bare.
        Const xky = "\CompilerValue\License\Wizard\XKYFile"
        Dim s As New Schemes With {
            .Xml = NewScheme(30, False, "lib:\CompilerValue\License\ResponseMethod\XMLLicense", "1", "lib:\SDK\Functionality\Basic", "basic-set", "lib:\SDK\Functionality\Licensed", "full-set"),
            .Apr = NewScheme(0, False, xky, Template("main.xky"), "\CompilerValue\License\Wizard\TrialPeriodXKYFile", Template("trial.xky"), "\CompilerValue\License\Wizard\DemoXKYFile", Template("demo.xky")),
            .Bare = NewScheme(0, False),
            .MainOnly = NewScheme(0, False, xky, Template("main.xky")),
            .Brand = NewScheme(0, True, xky, Template("main.xky"), "\Brand\BrandID", "50", "\CompilerValue\License\Wizard\AlternativeBrandIDs", "x;51"),
            .NoCount = NewScheme(0, False, xky, Template("main.xky"), "\CompilerValue\DontCheckLicenseCount", "1")}
        ' Child is made after the others because its parent parameter holds the GUID of Apr; a
        ' test relies on this to register an Apr key on Child.
        s.Child = NewScheme(0, False, xky, Template("main.xky"), "\CompilerValue\License\Wizard\ParentTagStr", s.Apr)
        ' The restart comes once, after all seven schemes and their parameters are inserted, so
        ' none is left out of what the site loads.
        Site.RestartApplication()
        Return s
    End Function

    Private Shared Function NewKey(scheme As String, Optional brand As Integer = 50, Optional active As Boolean = True, Optional counter As Integer = 1, Optional phones As String() = Nothing) As String
        ' The key is 20 upper-case hex characters, the same length as the "UNKNOWNKEY0000000000"
        ' the tests use for a key that does not exist.
        Dim key = Guid.NewGuid.ToString("N").Substring(0, 20).ToUpper
        ' @p4 fills both LicenseCounter and LicenseCounterOrig. The customer is always "C1", which
        ' the unregister test expects in the demo licence. ValidUntil is 100 days ahead, so the
        ' key has not expired.
        Site.Sql("INSERT INTO ninja_keys_license_codes (GUID, SchemeGUID, LicenseKey, BrandID, IsActive, LicenseCounter, LicenseCounterOrig, CustomerNumber, ValidUntil) VALUES (UUID(), @p0, @p1, @p2, @p3, @p4, @p4, 'C1', @p5)",
                 scheme, key, brand, active, counter, Today.AddDays(100))
        ' Nothing registers no phones. Each given phone takes a seat with PhoneStatus 0, so with
        ' the default counter of 1 a single phone fills the key; the licence-count test relies on
        ' this.
        For Each phone In If(phones, {})
            Site.Sql("INSERT INTO ninja_keys_license_codes_phoneids (GUID, LicenseKey, PhoneId, PhoneStatus) VALUES (UUID(), @p0, @p1, 0)", key, phone)
        Next
        Return key
    End Function

    Private Shared Function NewPhone() As String
        ' "PH", 10 hex characters, "-" and 6 more hex characters, which is 19 characters in all
        ' and new on each call.
        Return "PH" & Guid.NewGuid.ToString("N").Substring(0, 10) & "-" & Guid.NewGuid.ToString("N").Substring(0, 6)
    End Function

    Private Shared Function PhoneStatus(key As String, phone As String) As Object
        ' The raw value of the query is returned, and tests compare it with 0 after a registration
        ' and with 1 after an unregistration.
        Return Site.Sql("SELECT PhoneStatus FROM ninja_keys_license_codes_phoneids WHERE LicenseKey=@p0 AND PhoneId=@p1", key, phone)
    End Function

    ''' <summary>AES as the server and the softphone share it: key SHA-256 and IV MD5 of the session id.</summary>
    Private Shared Function SessionAes(session As String) As SymmetricAlgorithm
        ' Key and IV both come from the same UTF-8 bytes of the session id. SHA-256 gives 32
        ' bytes, so the cipher is AES-256, and MD5 gives 16 bytes, the AES block size needed for
        ' the IV. Aes.Create defaults to CBC with PKCS7 padding.
        Dim a = Aes.Create(), bytes = Text.Encoding.UTF8.GetBytes(session)
        a.Key = SHA256.Create().ComputeHash(bytes) : a.IV = MD5.Create().ComputeHash(bytes)
        Return a
    End Function

    Private Class Answer
        ''' <summary>
        ''' Json is Nothing when the handler answers an empty body. Session keeps the id the request
        ''' was made with, so Command can decrypt with the same key.
        ''' </summary>
        Public Json As Dictionary(Of String, Object), Session As String
        Public ReadOnly Property Status As Integer
            Get
                Return CInt(Json("ResponseStatus"))
            End Get
        End Property
        ''' <summary>The licence the answer carries (APR file or SDK licence XML), as text.</summary>
        Public ReadOnly Property Licence As String
            Get
                ' LicenseKey holds base64 text that decodes to UTF-8, either an INI-like template
                ' file or an XML document.
                Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(CStr(Json("LicenseKey"))))
            End Get
        End Property
        Public ReadOnly Property SdkLicence As XElement
            Get
                ' The XML licence has a License element under its root, and tests read children of
                ' it such as LicenseKey, IsTrial and SDKLicensedFunctionality.
                Return XElement.Parse(Licence).Element("License")
            End Get
        End Property
        Public ReadOnly Property Command As XElement
            Get
                Dim data = Convert.FromBase64String(CStr(Json("SoftphoneAPI")))
                ' SoftphoneAPI is base64 of AES ciphertext made with this request's session. After
                ' decryption it is an XML document whose root holds the Command element, and tests
                ' check its Value and SkipResetSettings attributes.
                Return XDocument.Parse(Text.Encoding.UTF8.GetString(SessionAes(Session).CreateDecryptor().TransformFinalBlock(data, 0, data.Length))).Root.Element("Command")
            End Get
        End Property
    End Class

    ''' <summary>Calls the handler with the plain keys, the licence key encrypted with the session id as the softphone does.</summary>
    Private Shared Function CallHandler(handler As String, scheme As String, phone As String, Optional key As String = "", Optional formData As String = Nothing, Optional brand As Integer = 50) As Answer
        ' Every call uses a new session id, so each request has its own encryption key.
        Dim session = Guid.NewGuid.ToString("N"), aid = ""
        ' For strings, > "" is true for any non-empty key. An empty key sends an empty aid.
        If key > "" Then
            Dim plain = Text.Encoding.UTF8.GetBytes(key)
            ' aid is base64, which can contain '+', '/' and '=', so it is escaped below before
            ' going into the query.
            aid = Convert.ToBase64String(SessionAes(session).CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length))
        End If
        ' parentWindow is always 2. bid defaults to 50, the same brand NewKey gives by default.
        Dim query = $"/licensing/handlers/{handler}.ashx?id={scheme}&sessionId={session}&licid={Uri.EscapeDataString(phone)}&bid={brand}&parentWindow=2&aid={Uri.EscapeDataString(aid)}"
        ' form_data is sent only when it is not Nothing; an empty JSON key from Form("") is still
        ' sent.
        If formData IsNot Nothing Then query &= "&form_data=" & Uri.EscapeDataString(formData)
        Dim body = Site.Body(Site.Get(query))
        ' An empty body gives a Json of Nothing instead of a parse error; the set-basic test
        ' checks this for an APR scheme.
        Return New Answer With {.Session = session, .Json = If(body = "", Nothing, New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(body))}
    End Function

#Region "license_activate_new_trial.ashx"
    <Fact>
    Public Sub TrialOnAnSdkSchemeSavesATrialKeyRegistersThePhoneAndAnswersTheSdkLicence()
        Dim s = Shared_.Value, phone = NewPhone()
        Dim answer = CallHandler("license_activate_new_trial", s.Xml, phone)
        Assert.Equal(9201, answer.Status)
        ' The saved trial key is found by its scheme, test flag, an invoice beginning "TRIAL_"
        ' (the backslash makes the underscore literal in LIKE) and 30 days of validity, which
        ' matches the Xml scheme's trialDays.
        Dim key = CStr(Site.Sql("SELECT LicenseKey FROM ninja_keys_license_codes WHERE SchemeGUID=@p0 AND IsTestKey=1 AND InvoiceNumber LIKE 'TRIAL\_%' AND DATEDIFF(ValidUntil, NOW())=30", s.Xml))
        Assert.Equal(key, answer.SdkLicence.Element("LicenseKey").Value)
        Assert.Equal("true", answer.SdkLicence.Element("IsTrial").Value)
        Assert.Equal("full-set", answer.SdkLicence.Element("SDKLicensedFunctionality").Value)
        Assert.Equal(0, PhoneStatus(key, phone))
        ' The answer must also carry a UriReplaced value containing "requ=".
        Assert.Contains("requ=", CStr(answer.Json("UriReplaced")))
    End Sub

    <Fact>
    Public Sub TrialOnAnAprSchemeAnswersTheTrialLicenceFileForTheGivenCustomer()
        Dim s = Shared_.Value, phone = NewPhone(), customer = "CN-" & Guid.NewGuid.ToString("N")
        ' The customer number is sent with spaces around it. The query below matches the unpadded
        ' value, so those spaces must not reach the saved row.
        Dim answer = CallHandler("license_activate_new_trial", s.Apr, phone, formData:=$"{{""CustomerNumber"":"" {customer} ""}}")
        Assert.Equal(9101, answer.Status)
        ' The query expects 7 days of validity, although the Apr scheme was created with trialDays
        ' 0.
        Dim key = CStr(Site.Sql("SELECT LicenseKey FROM ninja_keys_license_codes WHERE InvoiceNumber=@p0 AND CustomerNumber=@p0 AND IsTestKey=1 AND DATEDIFF(ValidUntil, NOW())=7", customer))
        Assert.StartsWith("[trial.xky]", answer.Licence)
        Assert.Contains("\License\ActivationID=" & key & vbCrLf, answer.Licence)
        Assert.Equal("ImportLicense", answer.Command.Attribute("Value").Value)
        Assert.Equal("1", answer.Command.Attribute("SkipResetSettings").Value)
        Assert.Equal(0, PhoneStatus(key, phone))
    End Sub

    <Fact>
    Public Sub TrialRefusesAnActivatedPhoneAFailedSaveAndRemovesAKeyWithoutLicenceFile()
        Dim s = Shared_.Value, phone = NewPhone()
        ' The phone already holds a seat on an Apr key, so a trial is refused.
        NewKey(s.Apr, phones:={phone})
        Assert.Equal(72281, CallHandler("license_activate_new_trial", s.Apr, phone).Status)
        ' An invoice number longer than its column cannot be saved.
        Assert.Equal(72307, CallHandler("license_activate_new_trial", s.Apr, NewPhone(), formData:=$"{{""CustomerNumber"":""{New String("9"c, 200)}""}}").Status)
        ' Bare has no template. The handler answers an error and must leave no key behind for that
        ' scheme, as the count of 0 shows.
        Dim answer = CallHandler("license_activate_new_trial", s.Bare, NewPhone())
        Assert.Equal(4006, answer.Status)
        Assert.Equal("APR template path is empty", answer.Json("Error"))
        Assert.Equal(0L, Convert.ToInt64(Site.Sql("SELECT COUNT(*) FROM ninja_keys_license_codes WHERE SchemeGUID=@p0", s.Bare)))
    End Sub
#End Region

#Region "license_dalmetro_get_status.ashx"
    <Fact>
    Public Sub GetStatusTellsARegisteredPhoneFromAnUnregisteredOne()
        Dim s = Shared_.Value, phone = NewPhone(), gone = NewPhone()
        ' A counter of 2 lets both phones be registered. Then gone is set to status 1, the
        ' unregistered state.
        Dim key = NewKey(s.Apr, counter:=2, phones:={phone, gone})
        Site.Sql("UPDATE ninja_keys_license_codes_phoneids SET PhoneStatus=1 WHERE PhoneId=@p0", gone)
        Dim answer = CallHandler("license_dalmetro_get_status", s.Apr, phone, key)
        Assert.Equal(75001, answer.Status)
        Assert.Equal("Success_75001_DoStatusRegisteredSuccess", answer.Json("ResponseStatusString"))
        ' An unregistered phone and one never seen on the key get the same status.
        Assert.Equal(79501, CallHandler("license_dalmetro_get_status", s.Apr, gone, key).Status)
        Assert.Equal(79501, CallHandler("license_dalmetro_get_status", s.Apr, NewPhone(), key).Status)
    End Sub

    <Fact>
    Public Sub GetStatusRefusesUnknownAndDeactivatedKeys()
        Dim s = Shared_.Value, phone = NewPhone()
        Assert.Equal(72279, CallHandler("license_dalmetro_get_status", s.Apr, phone, "UNKNOWNKEY0000000000").Status)
        ' The key is refused for being inactive even though the phone holds a seat on it.
        Assert.Equal(73031, CallHandler("license_dalmetro_get_status", s.Apr, phone, NewKey(s.Apr, active:=False, phones:={phone})).Status)
    End Sub
#End Region

#Region "license_register_dalmetro.ashx / license_register_phone.ashx"
    <Fact>
    Public Sub RegisterPhoneRegistersTheGivenKeyAndAnswersItsLicenceFile()
        Dim s = Shared_.Value, phone = NewPhone(), key = NewKey(s.Apr)
        ' The key is sent with a dash after its fourth character, yet the licence must carry the
        ' key without the dash.
        Dim answer = CallHandler("license_register_phone", s.Apr, phone, key.Substring(0, 4) & "-" & key.Substring(4))
        Assert.Equal(9101, answer.Status)
        Assert.StartsWith("[main.xky]", answer.Licence)
        Assert.Contains("\License\ActivationID=" & key & vbCrLf, answer.Licence)
        ' CreatedAt must hold this exact value in the answered file.
        Assert.Contains("\License\CreatedAt=2099-12-31T23-59-59" & vbCrLf, answer.Licence)
        Assert.Equal("ImportLicense", answer.Command.Attribute("Value").Value)
        Assert.Equal(0, PhoneStatus(key, phone))
        ' A log row for the key must be written with reason 2.
        Assert.Equal(2, Site.Sql("SELECT RegUnregReason FROM ninja_keys_license_log WHERE LicenseKey=@p0", key))
    End Sub

    <Fact>
    Public Sub RegisterWithoutKeyUsesThePhonesKeyElseMakesAFullKey()
        Dim s = Shared_.Value, phone = NewPhone(), key = NewKey(s.Apr)
        ' The phone sits on the key with status 1. With no key in the request, the handler must
        ' reuse that key and set the status back to 0.
        Site.Sql("INSERT INTO ninja_keys_license_codes_phoneids (GUID, LicenseKey, PhoneId, PhoneStatus) VALUES (UUID(), @p0, @p1, 1)", key, phone)
        Dim answer = CallHandler("license_register_dalmetro", s.Apr, phone)
        Assert.Equal(9101, answer.Status)
        Assert.Contains("\License\ActivationID=" & key & vbCrLf, answer.Licence)
        Assert.Equal(0, PhoneStatus(key, phone))

        phone = NewPhone()
        ' On MainOnly the new phone has no key anywhere, so the handler must create one.
        answer = CallHandler("license_register_dalmetro", s.MainOnly, phone)
        Assert.Equal(9101, answer.Status)
        ' The created key is found by the non-test flag, a customer number beginning "4160261_"
        ' (underscore escaped) and a ValidUntil in 1899.
        Dim madeKey = CStr(Site.Sql("SELECT LicenseKey FROM ninja_keys_license_codes WHERE SchemeGUID=@p0 AND IsTestKey=0 AND CustomerNumber LIKE '4160261\_%' AND YEAR(ValidUntil)=1899", s.MainOnly))
        Assert.Contains("\License\ActivationID=" & madeKey & vbCrLf, answer.Licence)
        Assert.Equal(0, PhoneStatus(madeKey, phone))
    End Sub

    <Fact>
    Public Sub RegisterChecksKeySchemeBrandAndLicenceCount()
        Dim s = Shared_.Value
        Assert.Equal(72279, CallHandler("license_register_dalmetro", s.Apr, NewPhone(), "UNKNOWNKEY0000000000").Status)
        Assert.Equal(73031, CallHandler("license_register_dalmetro", s.Apr, NewPhone(), NewKey(s.Apr, active:=False)).Status)
        ' A key of another scheme fits only the scheme that names it as parent.
        Dim answer = CallHandler("license_register_dalmetro", s.MainOnly, NewPhone(), NewKey(s.Apr))
        Assert.Equal(4002, answer.Status)
        ' The refusal must carry no licence: LicenseKey is either absent or null.
        Assert.False(answer.Json.ContainsKey("LicenseKey") AndAlso answer.Json("LicenseKey") IsNot Nothing)
        Assert.Equal(9101, CallHandler("license_register_dalmetro", s.Child, NewPhone(), NewKey(s.Apr)).Status)
        ' Brand schemes match the brand number or an alternative one.
        Assert.Equal(4003, CallHandler("license_register_dalmetro", s.Brand, NewPhone(), NewKey(s.Brand, brand:=52)).Status)
        ' The alternative list "x;51" holds a non-numeric entry, and 51 still matches.
        Assert.Equal(9101, CallHandler("license_register_dalmetro", s.Brand, NewPhone(), NewKey(s.Brand, brand:=51)).Status)
        ' The one seat is taken, unless the scheme turns the count check off.
        Assert.Equal(3061, CallHandler("license_register_dalmetro", s.Apr, NewPhone(), NewKey(s.Apr, phones:={NewPhone()})).Status)
        Assert.Equal(9101, CallHandler("license_register_dalmetro", s.NoCount, NewPhone(), NewKey(s.NoCount, phones:={NewPhone()})).Status)
    End Sub
#End Region

#Region "license_set_basic.ashx"
    <Fact>
    Public Sub SetBasicAnswersTheKeysSdkLicenceInBasicMode()
        ' The key is on the Xml scheme and the phone already holds its one seat.
        Dim s = Shared_.Value, phone = NewPhone(), key = NewKey(s.Xml, phones:={phone})
        Dim answer = CallHandler("license_set_basic", s.Xml, phone, key)
        Assert.Equal(79666, answer.Status)
        Assert.Equal(key, answer.SdkLicence.Element("LicenseKey").Value)
        Assert.Equal("basic-set", answer.SdkLicence.Element("SDKLicensedFunctionality").Value)
        Assert.Equal("true", answer.SdkLicence.Element("ActionUnregistrationSuccess").Value)
        ' RegisteredPhones is sent as text, "1" here.
        Assert.Equal("1", answer.SdkLicence.Element("RegisteredPhones").Value)
        ' On an APR scheme the handler answers an empty body, so Json is Nothing.
        Assert.Null(CallHandler("license_set_basic", s.Apr, phone, NewKey(s.Apr, phones:={phone})).Json)
    End Sub
#End Region

#Region "license_unregister_phone.ashx"
    Private Shared Function Form(key As String) As String
        ' The key goes in form_data and not in aid. An empty key gives an empty LicenseKey value,
        ' which the handler refuses.
        Return $"{{""CustomerNumber"":""7107-C1"",""LicenseKey"":""{key}""}}"
    End Function

    <Fact>
    Public Sub UnregisterOnAnSdkSchemeFreesTheSeatAndAnswersTheLicence()
        Dim s = Shared_.Value, phone = NewPhone(), key = NewKey(s.Xml, phones:={phone})
        Dim answer = CallHandler("license_unregister_phone", s.Xml, phone, formData:=Form(key))
        Assert.Equal(9005, answer.Status)
        ' After unregistering, the seat's status changes from 0 to 1.
        Assert.Equal(1, PhoneStatus(key, phone))
        Assert.Equal("false", answer.SdkLicence.Element("Registered").Value)
        Assert.Equal("basic-set", answer.SdkLicence.Element("SDKLicensedFunctionality").Value)
    End Sub

    <Fact>
    Public Sub UnregisterOnAnAprSchemeAnswersTheDemoLicenceFile()
        Dim s = Shared_.Value, phone = NewPhone(), key = NewKey(s.Apr, phones:={phone})
        Dim answer = CallHandler("license_unregister_phone", s.Apr, phone, formData:=Form(key))
        Assert.Equal(9005, answer.Status)
        ' The whole licence is compared: the demo template line, then the customer number "C1"
        ' that NewKey sets, then the key, each ending in CRLF.
        Assert.Equal($"[demo.xky]{vbCrLf}\License\CustomerNumber=C1{vbCrLf}\License\ActivationID={key}{vbCrLf}", answer.Licence)
        Assert.Equal("ImportLicense", answer.Command.Attribute("Value").Value)
        Assert.Equal(1, PhoneStatus(key, phone))
    End Sub

    <Fact>
    Public Sub UnregisterFallsBackOnTheMainAndShippedTemplatesAndRefusesEmptyInput()
        Dim s = Shared_.Value, phone = NewPhone(), key = NewKey(s.MainOnly, phones:={phone})
        ' MainOnly has no demo template, so the answer is built from the main template with
        ' IsDemoVersion added.
        Dim answer = CallHandler("license_unregister_phone", s.MainOnly, phone, formData:=Form(key))
        Assert.StartsWith("[main.xky]", answer.Licence)
        Assert.Contains("\System\IsDemoVersion=1" & vbCrLf, answer.Licence)
        Assert.Equal(1, PhoneStatus(key, phone))
        ' Brand 12 gets the zero customer and key, from the demo file the site ships.
        answer = CallHandler("license_unregister_phone", s.Bare, phone, formData:=Form(key), brand:=12)
        Assert.StartsWith("\System\IsDemoVersion=1" & vbCrLf, answer.Licence)
        Assert.Contains("\License\CustomerNumber=00000000" & vbCrLf & "\License\ActivationID=00000000000000000000" & vbCrLf, answer.Licence)
        Assert.EndsWith("\Brand\BrandID=12" & vbCrLf, answer.Licence)

        ' An empty key with a phone ID still counts as missing input, and the answer has status 0.
        answer = CallHandler("license_unregister_phone", s.Apr, phone, formData:=Form(""))
        Assert.Equal(0, answer.Status)
        Assert.Equal("No license key or phone ID given", answer.Json("Error"))
    End Sub
#End Region

End Class
