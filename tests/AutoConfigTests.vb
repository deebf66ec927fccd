Imports System.Net
Imports Xunit

''' <summary>
''' Fetches the auto-config page through Site and checks the whole answer: status, XML content type,
''' download file name and the SIP account elements of the document.
''' </summary>
Public Class AutoConfigTests

    <Fact>
    Public Sub AnswersTheProvisioningDocumentWithBothSipAccounts()
        Dim response = Site.Get("/dev/tempCalranexAutoConfig/tempCalranexAutoConfig.aspx")
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Equal("text/xml", response.Content.Headers.ContentType.MediaType)
        Assert.Contains("filename=data.xml", String.Join(",", response.Content.Headers.GetValues("Content-Disposition")))

        ' Accounts are read from provisioning/SIPAccounts. Their UniqueIDOfAccount values are
        ' compared as an ordered sequence, so the page must emit the two accounts in this order.
        Dim doc = XDocument.Parse(Site.Body(response))
        Dim accounts = doc.Root.Element("provisioning").Element("SIPAccounts").Elements("SIPAccount").ToList()
        Assert.Equal({"Zalsanex", "Finotel"}, accounts.Select(Function(a) a.Attribute("UniqueIDOfAccount").Value))
        Dim account = accounts(0)
        Assert.Equal("tblSettingsSIPAccountsValues", account.Attribute("table").Value)
        Assert.Equal("attr_SIPAcc_", account.Attribute("prefix").Value)
        Assert.Equal("1", account.Attribute("SettSIPAccountEditable").Value)
        Dim params = account.Elements("param").ToList()
        ' The first account must have exactly 15 param elements, each with setvalue "1", and the
        ' second exactly 17. Adding or dropping a parameter on either account fails the test.
        Assert.Equal(15, params.Count)
        Assert.All(params, Sub(p) Assert.Equal("1", p.Attribute("setvalue").Value))
        Assert.Equal("pbx.sipbase.de", params.Single(Function(p) p.Attribute("name").Value = "Registrar").Attribute("value").Value)
        Assert.Equal("<SIP_ACCOUNT_1_PASSWORD>", params.Single(Function(p) p.Attribute("name").Value = "Password").Attribute("value").Value)
        params = accounts(1).Elements("param").ToList()
        Assert.Equal(17, params.Count)
        Assert.Equal("blf.finotel.com", params.Single(Function(p) p.Attribute("name").Value = "Registrar").Attribute("value").Value)
    End Sub

End Class
