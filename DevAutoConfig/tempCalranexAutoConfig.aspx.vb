Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Serves a fixed SIP provisioning XML document as a download: Init builds a provisioning tree with
''' two SIPAccount entries through AppendSipAccount, turns the document into bytes and writes them
''' to the response.
''' </summary>
Public Class dev_tempCalranexAutoConfig_tempCalranexAutoConfig
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' All the work runs in Init, before Load, and the Handles clause wires it regardless of
    ''' SupportAutoEvents.
    ''' </summary>
    Private Sub dev_tempCalranexAutoConfig_tempCalranexAutoConfig_Init(sender As Object, e As EventArgs) Handles Me.Init

        Dim node_AccountConnectionLoadBalancing, node_SIPAccounts, node As System.Xml.XmlNode
        Dim xmlDoc As System.Xml.XmlDocument = HelpersObnorelPublic.XML.XmlBuilder.XmlInitXmlDoc("root")
        ' The provisioning element is placed under the document's child node at index 1, as
        ' produced by XmlInitXmlDoc.
        node = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, xmlDoc.ChildNodes(1), "provisioning", "")

        node_SIPAccounts = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, node, "SIPAccounts", "")
        ' List order is kept, so each pair becomes one param element in this order, and a repeated
        ' name would be written twice.
        Dim SIPAccount As List(Of Tuple(Of String, String)) = New List(Of Tuple(Of String, String)) From {
            Tuple.Create("Register", "1"),
            Tuple.Create("Registrar", "pbx.sipbase.de"),
            Tuple.Create("Realm", "pbx.sipbase.de"),
            Tuple.Create("UserName", "100-00000001"),
            Tuple.Create("Password", "<SIP_ACCOUNT_1_PASSWORD>"),
            Tuple.Create("DisplayName", "J.Doe"),
            Tuple.Create("DisableVideo", "1"),
            Tuple.Create("SocketType", "UDP"),
            Tuple.Create("SIPPort", "5060"),
            Tuple.Create("RegisterExpires", "300"),
            Tuple.Create("DNSServer", "0"),
            Tuple.Create("Anonymous", "0"),
            Tuple.Create("DTMFInbandOutband", "1"),
            Tuple.Create("UseExternalIP", "1"),
            Tuple.Create("SIPPortOutbound", "5060")
        }
        AppendSipAccount(xmlDoc, node_SIPAccounts, "Zalsanex", True, SIPAccount)



        ' Reusing the variable for a new list leaves the first account as it is, because its
        ' params were already appended to xmlDoc. The empty RegistrarOutbound still gets its own
        ' param element.
        SIPAccount = New List(Of Tuple(Of String, String)) From {
            Tuple.Create("Register", "1"),
            Tuple.Create("Registrar", "blf.finotel.com"),
            Tuple.Create("Realm", "blf.finotel.com"),
            Tuple.Create("UserName", "sampleuser2"),
            Tuple.Create("Password", "<SIP_ACCOUNT_2_PASSWORD>"),
            Tuple.Create("DisplayName", "DemoB"),
            Tuple.Create("DisableVideo", "1"),
            Tuple.Create("SocketType", "UDP"),
            Tuple.Create("SIPPort", "5060"),
            Tuple.Create("RegisterExpires", "300"),
            Tuple.Create("DNSServer", "0"),
            Tuple.Create("Anonymous", "0"),
            Tuple.Create("DTMFInbandOutband", "1"),
            Tuple.Create("UseExternalIP", "1"),
            Tuple.Create("RTPEncryption", "SRTP"),
            Tuple.Create("RegistrarOutbound", ""),
            Tuple.Create("SIPPortOutbound", "5060")
        }
        AppendSipAccount(xmlDoc, node_SIPAccounts, "Finotel", True, SIPAccount)
        Dim strXlm As String = HelpersObnorelPublic.XML.Converts.IndentXML(xmlDoc)


        ' The bytes come from the document itself and are sent as data.xml with the text/xml type
        ' and UTF-8.
        Dim bytes As Byte() = HelpersObnorelPublic.XML.Converts.XmlDocToBytes(xmlDoc)
        HelpersObnorelPublic.HTTP.ResponseBYTE(bytes, "data.xml", HelpersObnorelPublic.HTTP.ResponseType.TextXml, System.Text.Encoding.UTF8, True, True)
    End Sub

    ''' <summary>
    ''' Adds one SIPAccount element under node_SIPAccounts and one param child for each pair. For
    ''' example, "Finotel", True and a SIPPort/5060 pair give UniqueIDOfAccount="Finotel",
    ''' SettSIPAccountEditable="1" and a param with setvalue="1", name="SIPPort" and value="5060".
    ''' </summary>
    Private Sub AppendSipAccount(xmlDoc As System.Xml.XmlDocument, node_SIPAccounts As System.Xml.XmlNode, UniqueIDOfAccount As String, SettSIPAccountEditable As Boolean, params As List(Of Tuple(Of String, String)))
        Dim node_SIPAccounts_SIPAccount As System.Xml.XmlNode

        ' table and prefix are the same for every account; only the ID and the editable flag
        ' change.
        Dim attributes As New List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute) From {
            New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("table", "tblSettingsSIPAccountsValues"),
            New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("prefix", "attr_SIPAcc_"),
            New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("UniqueIDOfAccount", UniqueIDOfAccount),
            New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("SettSIPAccountEditable", CStr(IIf(SettSIPAccountEditable, 1, 0)))
        }
        node_SIPAccounts_SIPAccount = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, node_SIPAccounts, "SIPAccount", attributes, "")
        For Each param As Tuple(Of String, String) In params
            ' A new list for each pair keeps the account-level attributes out of the param
            ' elements.
            attributes = New List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute) From {
                New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("setvalue", "1"),
                New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("name", param.Item1),
                New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("value", param.Item2)
            }
            ' The returned node is not needed, and params are leaf elements with empty text.
            HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xmlDoc, node_SIPAccounts_SIPAccount, "param", attributes, "")
        Next

    End Sub
End Class
