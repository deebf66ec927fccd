Imports Xunit

''' <summary>The shop API, /licenseRequest.aspx (part 003).</summary>
Public Class ShopApiTests

    ''' <summary>
    ''' Fixed scheme GUID passed to NewScheme, so the reset test always works on this exact scheme.
    ''' Because NewScheme inserts nothing when the GUID already exists, repeated runs reuse the same
    ''' rows.
    ''' </summary>
    Private Const ResetScheme As String = "6c5b17d5f660462cad2226eafe9c27c1"

    ''' <summary>
    ''' Appends the query unescaped, so callers must escape values themselves (see B64). It drops
    ''' any leading U+FEFF so parsing starts at the XML itself, and returns the root for callers to
    ''' read Errors or LicenseKeys.
    ''' </summary>
    Private Shared Function Shop(query As String) As XElement
        Dim body = Site.Body(Site.Get("/licenseRequest.aspx?" & query))
        Return XDocument.Parse(body.TrimStart(ChrW(&HFEFF))).Root
    End Function

    ''' <summary>
    ''' Joins code and text with one space, as in "100 Service is disabled", so callers can compare
    ''' either the whole line or only Split(" "c)(0). An answer without Errors throws, because
    ''' Element returns Nothing.
    ''' </summary>
    Private Shared Function ErrorOf(answer As XElement) As String
        Return answer.Element("Errors").Element("ErrorCode").Value & " " & answer.Element("Errors").Element("ErrorString").Value
    End Function

    Private Shared Function B64(value As String) As String
        Return Uri.EscapeDataString(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(value)))
    End Function

    ''' <summary>A scheme with brand id, allowed for 127.0.0.1 (guid given: kept when it exists).</summary>
    Private Shared Function NewScheme(Optional active As Integer = 1, Optional isBrand As Integer = 0, Optional validUntil As String = "1899-12-31", Optional brandID As String = "12", Optional guid As String = Nothing) As String
        ' Uses the given GUID unless it is Nothing; format "N" gives 32 hex digits without
        ' hyphens.
        Dim scheme = If(guid, System.Guid.NewGuid.ToString("N"))
        ' For an existing GUID nothing is inserted or updated, so the active, isBrand, validUntil
        ' and brandID arguments are then ignored.
        If Convert.ToInt32(Site.Sql("SELECT COUNT(*) FROM terzbautoprov_schemes WHERE GUID=@p0", scheme)) = 0 Then
            Site.Sql("INSERT INTO terzbautoprov_schemes (GUID, active, isBrand, validUntil) VALUES (@p0, @p1, @p2, @p3)", scheme, active, isBrand, validUntil)
            Site.Sql("INSERT INTO terzbautoprov_schemes_params (SchemeGUID, ParamType, Name, Value) VALUES (@p0, 0, @p1, @p2)", scheme, "\Brand\BrandID", brandID)
            Site.Sql("INSERT INTO ninja_keys_license_API_IP_restrictions (SchemeGUID, IPs) VALUES (@p0, '10.9.9.9;127.0.0.1')", scheme)
        End If
        Return scheme
    End Function

    Private Shared Function NewKey(scheme As String, counter As Integer, Optional deleted As Integer = 0) As String
        Dim key = System.Guid.NewGuid.ToString("N").Substring(0, 20).ToUpper
        ' Customer 'C1' and invoice 'I1' are fixed; increase and decrease requests send these same
        ' values Base64-encoded.
        Site.Sql("INSERT INTO ninja_keys_license_codes (GUID, LicenseKey, SchemeGUID, CustomerNumber, InvoiceNumber, LicenseDate, LicenseCounter, Deleted) VALUES (UUID(), @p0, @p1, 'C1', 'I1', '2024-05-06 07:08:09', @p2, @p3)", key, scheme, counter, deleted)
        Return key
    End Function

    ''' <summary>
    ''' With no URL the site handles requests internally; with a URL, UseInternRequest is false and
    ''' RequestURL points there. Enabled is set to true in both cases. Each call restarts the
    ''' application through Site.UseLicense, which is why every test restores the licence in
    ''' Finally.
    ''' </summary>
    Private Shared Sub UseShopLicence(Optional requestUrl As String = Nothing)
        Site.UseLicense(Sub(lic)
                            Dim licensing = lic.Element("Licensing")
                            licensing.Element("Enabled").Value = "true"
                            licensing.Element("UseInternRequest").Value = If(requestUrl Is Nothing, "true", "false")
                            If requestUrl IsNot Nothing Then licensing.Element("RequestURL").Value = requestUrl
                        End Sub)
    End Sub

    <Fact>
    Public Sub ChecksBeforeTheLicensingModule()
        Dim scheme = NewScheme()
        ' This SID has an IP row but no scheme row. It shows the checks run in order: empty SID
        ' (111), then IP (101), then disabled service (100), all while the shipped licence is
        ' unchanged.
        Dim unlisted = System.Guid.NewGuid.ToString("N")
        Site.Sql("INSERT INTO ninja_keys_license_API_IP_restrictions (SchemeGUID, IPs) VALUES (@p0, '10.9.9.9')", unlisted)

        Assert.Equal("111 Please check the SID-param in the uri! This param cannot be empty!", ErrorOf(Shop("SID=&TYPE=createlicense")))
        Assert.StartsWith("101 Not allowed to use this service. IP ""127.0.0.1""", ErrorOf(Shop("SID=" & unlisted & "&TYPE=createlicense")))
        ' The shipped licence has the licensing module off.
        Assert.Equal("100 Service is disabled", ErrorOf(Shop("SID=" & scheme & "&TYPE=createlicense")))
    End Sub

    <Fact>
    Public Sub CreateLicenseIssuesAndStoresAKey()
        Dim scheme = NewScheme()
        Try
            UseShopLicence()
            ' Text values go through B64, while QTY is sent as a plain integer.
            Dim answer = Shop("SID=" & scheme & "&TYPE=CreateLicense&CUNR=" & B64("K-77") & "&INVNR=" & B64("R-2024-1") & "&QTY=3&FIRSTNAME=" & B64("Jörg") & "&COMPANY=" & B64("ACME")).Element("LicenseKeys")
            Dim key = answer.Element("LicenseKey").Value
            Assert.Equal(20, key.Length)
            ' The formatted key is the 20 characters in five hyphen-separated groups of four.
            Assert.Matches("^(\w{4}-){4}\w{4}$", answer.Element("LicenseKeyFormated").Value)
            Assert.Equal("createlicense", answer.Element("RequestType").Value)
            Assert.Equal("Jörg", answer.Element("Firstname").Value)
            ' SDKLicense holds XML as text, so it is parsed a second time; NumberOfLicenses equals
            ' QTY.
            Assert.Equal("3", XElement.Parse(answer.Element("SDKLicense").Value).Descendants("NumberOfLicenses").Single.Value)
            ' A single row proves the decoded customer, invoice and company, the counter from QTY,
            ' and BrandID 12 from the scheme's parameter row.
            Assert.Equal("K-77|R-2024-1|3|12|ACME", Site.Sql("SELECT CONCAT_WS('|', CustomerNumber, InvoiceNumber, LicenseCounter, BrandID, Company) FROM ninja_keys_license_codes WHERE LicenseKey=@p0 AND SchemeGUID=@p1", key, scheme))
        Finally
            ' Writes back the shipped licence, with the module off, so the next test starts from
            ' it.
            Site.UseLicense(Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub IncreaseAndDecreaseLicense()
        Dim scheme = NewScheme()
        Dim key = NewKey(scheme, 2)
        Try
            UseShopLicence()
            Dim answer = Shop("SID=" & scheme & "&TYPE=increaselicense&AID=" & key & "&CUNR=" & B64("C1") & "&INVNR=" & B64("I1") & "&QTY=3").Element("LicenseKeys")
            Assert.Equal(key, answer.Element("LicenseKey").Value)
            Assert.Equal("True", answer.Element("TaskDone").Value)
            Assert.Equal(5, Convert.ToInt32(Site.Sql("SELECT LicenseCounter FROM ninja_keys_license_codes WHERE LicenseKey=@p0", key)))

            ' No QTY is sent; the key ends up with Deleted=1 rather than a reduced counter.
            answer = Shop("SID=" & scheme & "&TYPE=decreaselicense&AID=" & key & "&CUNR=" & B64("C1") & "&INVNR=" & B64("I1")).Element("LicenseKeys")
            Assert.Equal(key, answer.Element("LicenseKey").Value)
            Assert.Equal(1, Convert.ToInt32(Site.Sql("SELECT Deleted FROM ninja_keys_license_codes WHERE LicenseKey=@p0", key)))
        Finally
            Site.UseLicense(Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub TerminateAndCancelTermination()
        Dim scheme = NewScheme()
        Dim key = NewKey(scheme, 1)
        Dim day = Today.AddDays(10)
        Try
            UseShopLicence()
            Dim answer = Shop("SID=" & scheme & "&TYPE=terminate&AID=" & key & "&DATEOFTERMINATION=" & day.ToString("yyyy-MM-dd")).Element("LicenseKeys")
            ' The answer writes the time part with hyphens: yyyy-MM-dd followed by T00-00-00.
            Assert.Equal(day.ToString("yyyy-MM-dd") & "T00-00-00", answer.Element("DateOfTermination").Value)
            Assert.Equal(day, CDate(Site.Sql("SELECT DateOfTermination FROM ninja_keys_license_codes WHERE LicenseKey=@p0", key)))

            answer = Shop("SID=" & scheme & "&TYPE=canceltermination&AID=" & key).Element("LicenseKeys")
            ' Only the date prefix is compared, because the time of day varies.
            Assert.StartsWith(Today.ToString("yyyy-MM-dd"), answer.Element("DateOfCancelTermination").Value)
            ' After cancelling, the stored termination date falls in year 1899; only the year is
            ' checked.
            Assert.Equal(1899, CDate(Site.Sql("SELECT DateOfTermination FROM ninja_keys_license_codes WHERE LicenseKey=@p0", key)).Year)
        Finally
            Site.UseLicense(Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub ResetLicenseOnlyForItsScheme()
        Dim scheme = NewScheme(guid:=ResetScheme)
        Dim other = NewScheme()
        Dim key = NewKey(scheme, 1)
        Site.Sql("INSERT INTO ninja_keys_license_codes_phoneids (GUID, LicenseKey, PhoneId) VALUES (UUID(), @p0, 'phone-1')", key)
        Try
            UseShopLicence()
            Dim answer = Shop("SID=" & scheme & "&TYPE=resetlicense&AID=" & key).Element("LicenseKeys")
            Assert.Equal("True", answer.Element("TaskDone").Value)
            Dim sdk = XElement.Parse(answer.Element("SDKLicense").Value)
            Assert.Equal({"0", "false"}, {sdk.Descendants("NumberOfLicenses").Single.Value, sdk.Descendants("Registered").Single.Value})
            Assert.Equal(0, Convert.ToInt32(Site.Sql("SELECT COUNT(*) FROM ninja_keys_license_codes_phoneids WHERE LicenseKey=@p0", key)))

            ' The same request type on a freshly created scheme is refused, so reset is tied to
            ' ResetScheme.
            Assert.Equal("2113 Request type not allowed for this scheme", ErrorOf(Shop("SID=" & other & "&TYPE=resetlicense&AID=" & NewKey(other, 1))))
        Finally
            Site.UseLicense(Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub ParameterErrors()
        Dim scheme = NewScheme()
        Dim key = NewKey(scheme, 1)
        Dim deletedKey = NewKey(scheme, 1, deleted:=1)
        Dim otherKey = NewKey(NewScheme(), 1)
        Dim profiles = {NewScheme(active:=0), NewScheme(isBrand:=1), NewScheme(validUntil:="2001-01-01"), NewScheme(brandID:="")}
        Dim unknown = System.Guid.NewGuid.ToString("N")
        ' The IP is allowed but no scheme row exists, which yields 501 instead of 101.
        Site.Sql("INSERT INTO ninja_keys_license_API_IP_restrictions (SchemeGUID, IPs) VALUES (@p0, '127.0.0.1')", unknown)
        Site.Sql("INSERT INTO ninja_keys_license_codes (GUID, LicenseKey, SchemeGUID, CustomerNumber, InvoiceNumber) VALUES (UUID(), 'X', @p0, 'C9', 'I9')", scheme)
        Dim create = "SID=" & scheme & "&TYPE=createlicense"
        Try
            UseShopLicence()
            ' "upgrade" is not a known type.
            Assert.Equal("102 No request type defined", ErrorOf(Shop("SID=" & scheme & "&TYPE=upgrade")))
            Assert.Equal("501", ErrorOf(Shop("SID=" & unknown & "&TYPE=terminate")).Split(" "c)(0))
            Assert.Equal({"503", "505", "507", "511"}, profiles.Select(Function(p) ErrorOf(Shop("SID=" & p & "&TYPE=terminate")).Split(" "c)(0)))

            ' Each request omits or spoils one field: no CUNR 301, no INVNR 311, CUNR "%%" (not
            ' Base64) 351, QTY "x" 321, COMPANY "**" 359.
            Assert.Equal("301", ErrorOf(Shop(create & "&INVNR=" & B64("I9") & "&QTY=1")).Split(" "c)(0))
            Assert.Equal("311", ErrorOf(Shop(create & "&CUNR=" & B64("C9") & "&QTY=1")).Split(" "c)(0))
            Assert.Equal("351", ErrorOf(Shop(create & "&CUNR=%25%25&INVNR=" & B64("I9") & "&QTY=1")).Split(" "c)(0))
            Assert.Equal("321", ErrorOf(Shop(create & "&CUNR=" & B64("C9") & "&INVNR=" & B64("I9") & "&QTY=x")).Split(" "c)(0))
            Assert.Equal("359", ErrorOf(Shop(create & "&CUNR=" & B64("C9") & "&INVNR=" & B64("I9") & "&QTY=1&COMPANY=**")).Split(" "c)(0))
            Assert.Equal("601 Found a previous request for these customer-invoice-profile in the database", ErrorOf(Shop(create & "&CUNR=" & B64("C9") & "&INVNR=" & B64("I9") & "&QTY=1")))

            ' Ends with AID= so each check appends its own key.
            Dim terminate = "SID=" & scheme & "&TYPE=terminate&DATEOFTERMINATION=" & Today.ToString("yyyy-MM-dd") & "&AID="
            ' Empty AID 211, unknown key 212, key of another scheme 213, deleted key 251.
            Assert.Equal("211", ErrorOf(Shop(terminate)).Split(" "c)(0))
            Assert.Equal("212", ErrorOf(Shop(terminate & "NOTAKEY0000")).Split(" "c)(0))
            Assert.Equal("213", ErrorOf(Shop(terminate & otherKey)).Split(" "c)(0))
            Assert.Equal("251", ErrorOf(Shop(terminate & deletedKey)).Split(" "c)(0))
            ' A day-first date gives 701 even though it lies in the future; a well-formed past
            ' date gives 705.
            Assert.Equal("701", ErrorOf(Shop("SID=" & scheme & "&TYPE=terminate&DATEOFTERMINATION=31.12.2099&AID=" & key)).Split(" "c)(0))
            Assert.Equal("705 DateOfTermination cannot be in the past", ErrorOf(Shop("SID=" & scheme & "&TYPE=terminate&DATEOFTERMINATION=2020-01-01&AID=" & key)))
        Finally
            Site.UseLicense(Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub RemoteRefusalIsSplitIntoCodeAndText()
        Dim scheme = NewScheme()
        ' The STANDIN_URL variable overrides the default local address.
        Dim standIn = If(Environment.GetEnvironmentVariable("STANDIN_URL"), "http://127.0.0.1:8091/")
        ' A new invoice each run keeps earlier runs from triggering the previous-request check
        ' (601).
        Dim create = "SID=" & scheme & "&TYPE=createlicense&CUNR=" & B64("C1") & "&INVNR=" & B64(System.Guid.NewGuid.ToString) & "&QTY=1"
        Try
            ' The site forwards the request to RequestURL. The expected text shows how refuse_text
            ' returns: Key_not__found becomes "Key not-found".
            UseShopLicence(standIn & "licensing.aspx?source=autoprov&refuse_code=42&refuse_text=Key_not__found")
            Assert.Equal("42 Key not-found", ErrorOf(Shop(create)))

            ' A non-numeric refuse_code is reported as 1511 with the text kept; setting the
            ' licence again restarts the site once more.
            UseShopLicence(standIn & "licensing.aspx?source=autoprov&refuse_code=x&refuse_text=No_seats")
            Assert.Equal("1511 No seats", ErrorOf(Shop(create)))
        Finally
            Site.UseLicense(Nothing)
        End Try
    End Sub

End Class
