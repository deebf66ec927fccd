' Builds the server-side control tree for a license splash page: a head with a title and meta
' tags, then a server form holding a hidden field, a preloader overlay, a check section, a
' basic-mode overlay with its button, two action buttons and two alternative license panels.
' FrameworkInitialize drives the work. After base initialization, BuildControlTree calls the
' builder functions depth-first. Each builder creates a control, stores it in the matching
' inherited field, sets its ID and attributes, and appends its children through AddChild in render
' order. LiteralControl instances carry the fixed markup and whitespace between the server
' controls. The first constructor call fills the shared dependency list, and every instance then
' registers it, so changes to the markup or code-behind file are tracked.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls


Namespace ASP
''' <summary>
''' Each request gets a new instance, whose constructor and FrameworkInitialize build a fresh
''' control tree. The two shared fields outlive instances and persist for the life of the
''' application domain.
''' </summary>
<System.Runtime.CompilerServices.CompilerGlobalScope()>
Public Class licensing_calranex_v3_mia_license_tfrmlicensesplash_aspx
    Inherits Global.licensing_calranex_v3_mia_license_TfrmLicenseSplash

    ''' <summary>
    ''' The first constructor call sets this, so the dependency array is built only once. It stays
    ''' True from then on.
    ''' </summary>
    Private Shared _initialized As Boolean
    ''' <summary>
    ''' Holds the converted form of the two paths returned by GetWrappedFileDependencies. It is
    ''' typed Object because this code only hands it back to AddWrappedFileDependencies and never
    ''' reads it.
    ''' </summary>
    Private Shared _fileDependencies As Object

    ''' <summary>
    ''' Runs per instance: it sets the virtual path, fills the shared dependencies on first use,
    ''' then sets the script timeout.
    ''' </summary>
    <DebuggerNonUserCode()>
    Public Sub New()
        ' The virtual path is assigned on every instance, not only the first, because it is
        ' instance state of the page rather than shared data.
        Me.AppRelativeVirtualPath = "~/licensing/calranex-v3-mia/license_TfrmLicenseSplash.aspx"
        If Not _initialized Then
            ' Dim x(1) declares an upper bound of 1, so the array has exactly two slots: the
            ' markup file and its code-behind file.
            Dim dependencies(1) As String
            dependencies(0) = "~/licensing/calranex-v3-mia/license_TfrmLicenseSplash.aspx"
            dependencies(1) = "~/licensing/calranex-v3-mia/license_TfrmLicenseSplash.aspx.vb"
            ' The conversion happens once here, so later instances skip it and reuse the shared
            ' result.
            _fileDependencies = GetWrappedFileDependencies(dependencies)
            _initialized = True
        End If
        ' ScriptTimeout is measured in seconds and is assigned on every instance. ASP.NET applies
        ' it only when debug compilation is off.
        Server.ScriptTimeout = 30000000
    End Sub

    ''' <summary>
    ''' Returning False disables wiring of handlers by method name. Methods such as Page_Load in the
    ''' base class therefore run only if they are attached explicitly.
    ''' </summary>
    Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Writes the attribute through IAttributeAccessor, so it lands in the control's attribute
    ''' collection and renders verbatim in the tag. The cast throws InvalidCastException for a
    ''' control without that interface.
    ''' </summary>
    Private Shared Sub SetAttr(ByVal ctrl As Object, ByVal name As String, ByVal value As String)
        DirectCast(ctrl, IAttributeAccessor).SetAttribute(name, value)
    End Sub

    ''' <summary>
    ''' Uses AddParsedSubObject, the same path parsed markup takes. The call order fixes the render
    ''' order, so reordering AddChild calls reorders the HTML output.
    ''' </summary>
    Private Shared Sub AddChild(ByVal parent As Object, ByVal child As Object)
        DirectCast(parent, IParserAccessor).AddParsedSubObject(child)
    End Sub

    <DebuggerNonUserCode()>
    Private Function BuildLiteral2() As LiteralControl
        ' Added first in BuildControlTree, so this marker comment, the doctype and the html start
        ' tag open the response before anything else the page renders.
        Return New LiteralControl(vbCrLf & "<!--MELVAREX-URL-IS-VALID-->" & vbCrLf & "<!DOCTYPE html>" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf)
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildTitle() As HtmlTitle
        ' No text is set, but the head still gets a title element through this empty control.
        Return New HtmlTitle()
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildMetaContentType() As HtmlMeta
        Dim meta As New HtmlMeta()
        ' Declares UTF-8, which the non-ASCII characters in later literal text need in order to
        ' show as written, provided the response is sent in that encoding.
        SetAttr(meta, "http-equiv", "content-type")
        meta.Content = "text/html; charset=utf-8"
        Return meta
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildMetaViewport() As HtmlMeta
        Dim meta As New HtmlMeta()
        ' The viewport settings tell mobile browsers to lay out at device width with an initial
        ' zoom of 1.
        meta.Name = "viewport"
        meta.Content = "width=device-width, initial-scale=1, shrink-to-fit=no"
        Return meta
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildHead() As HtmlHead
        ' As the server head, this control becomes Page.Header, which is where Page.Title and
        ' stylesheet themes write. Its children render as title, content-type meta, then viewport
        ' meta.
        Dim head As New HtmlHead("head")
        AddChild(head, BuildTitle())
        AddChild(head, BuildMetaContentType())
        AddChild(head, BuildMetaViewport())
        Return head
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral7() As LiteralControl
        ' Opens the body. The next server control is the form, and everything inside the body
        ' except the closing literal hangs under that form.
        Return New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral8() As LiteralControl
        Return New LiteralControl(vbCrLf & vbCrLf & "    ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildHidSoftphoneSession() As HiddenField
        ' As a HiddenField inside the server form, its value is posted back with the form and read
        ' back on the next request.
        Dim ctrl As New HiddenField()
        ' The inherited field is assigned so server code can read or set the hidden value. The
        ' same pattern recurs in every builder below.
        hid_SoftphoneSession = ctrl
        ctrl.ID = "hid_SoftphoneSession"
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral9() As LiteralControl
        Return New LiteralControl(vbCrLf & "        " & vbCrLf & "    ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral10() As LiteralControl
        ' Backdrop and spinner image are plain markup and cannot be changed from server code. The
        ' relative src is resolved by the browser against the page's folder.
        Return New LiteralControl(vbCrLf & "        <div class=""preloader_bg w-100 h-100""></div>" & vbCrLf & "        <img class=""preloader_image git_common_center"" src=""assets/svg_801_preloader.svg"" />" & vbCrLf & "        ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildPreloaderText() As HtmlGenericControl
        Dim ctrl As New HtmlGenericControl("div")
        ' Only the text div in the preloader is a server control, giving it a field and an ID that
        ' server code can reach.
        preloader_text = ctrl
        ctrl.ID = "preloader_text"
        SetAttr(ctrl, "class", "preloader_text git_common_center")
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral11() As LiteralControl
        Return New LiteralControl(vbCrLf & "    ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildGitSectionPreloader() As HtmlGenericControl
        Dim ctrl As New HtmlGenericControl("section")
        git_section_preloader = ctrl
        ctrl.ID = "git_section_preloader"
        ' The fixed-top and full-size classes make this section cover the viewport. Its children
        ' render as backdrop and image, text div, then trailing whitespace.
        SetAttr(ctrl, "class", "git_section_preloader w-100 h-100 fixed-top")
        AddChild(ctrl, BuildLiteral10())
        AddChild(ctrl, BuildPreloaderText())
        AddChild(ctrl, BuildLiteral11())
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral12() As LiteralControl
        Return New LiteralControl(vbCrLf & "        " & vbCrLf & "    ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral13() As LiteralControl
        Return New LiteralControl(vbCrLf & "        ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral14() As LiteralControl
        Return New LiteralControl(vbCrLf & "            ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildSpanCheck() As HtmlGenericControl
        ' The span is the innermost element of the check section, nested as section > div > span.
        ' Each level has its own field, so any of them can be hidden or changed independently.
        Dim ctrl As New HtmlGenericControl("span")
        span_check = ctrl
        ctrl.ID = "span_check"
        SetAttr(ctrl, "class", "span_check")
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral15() As LiteralControl
        Return New LiteralControl(vbCrLf & "        ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildDivCheckWrapper() As HtmlGenericControl
        Dim ctrl As New HtmlGenericControl("div")
        div_check_wrapper = ctrl
        ctrl.ID = "div_check_wrapper"
        SetAttr(ctrl, "class", "div_check_wrapper")
        AddChild(ctrl, BuildLiteral14())
        AddChild(ctrl, BuildSpanCheck())
        AddChild(ctrl, BuildLiteral15())
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral16() As LiteralControl
        Return New LiteralControl(vbCrLf & "    ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildGitCheck() As HtmlGenericControl
        Dim ctrl As New HtmlGenericControl("section")
        git_check = ctrl
        ctrl.ID = "git_check"
        ' The check section wraps the div wrapper between two whitespace literals, so its rendered
        ' indentation matches the surrounding markup.
        SetAttr(ctrl, "class", "git_check")
        AddChild(ctrl, BuildLiteral13())
        AddChild(ctrl, BuildDivCheckWrapper())
        AddChild(ctrl, BuildLiteral16())
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral17() As LiteralControl
        Return New LiteralControl(vbCrLf & vbCrLf & "    ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral18() As LiteralControl
        ' Opens isBASIC_wrapper in plain markup. Its closing div comes from BuildLiteral20, so
        ' these two literals must stay paired around the text div and the button.
        Return New LiteralControl(vbCrLf & "        <div class=""isBASIC_bg w-100 h-100""></div>" & vbCrLf & "        <div class=""isBASIC_wrapper git_common_center"">" & vbCrLf & "            ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildDivIsBasicText() As HtmlGenericControl
        Dim ctrl As New HtmlGenericControl("div")
        div_isBasic_text = ctrl
        ctrl.ID = "div_isBasic_text"
        SetAttr(ctrl, "class", "div_isBasic_text")
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral19() As LiteralControl
        Return New LiteralControl(vbCrLf & "            ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildBtnGotoBasic() As Button
        Dim ctrl As New Button()
        btn_gotoBasic = ctrl
        ' The stylesheet skin is applied before the ID, attributes and Text are set, so those
        ' explicit values override anything the skin provides. Moving this call later would let
        ' the skin win.
        ctrl.ApplyStyleSheetSkin(Me)
        ctrl.ID = "btn_gotoBasic"
        SetAttr(ctrl, "class", "btn btn-primary btn-w-100")
        ctrl.Text = "Mit BASIC weitermachen"
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral20() As LiteralControl
        ' Closes isBASIC_wrapper, which BuildLiteral18 opened.
        Return New LiteralControl(vbCrLf & "        </div>" & vbCrLf & "    ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildGitSectionIsBasic() As HtmlGenericControl
        Dim ctrl As New HtmlGenericControl("section")
        git_section_isBASIC = ctrl
        ctrl.ID = "git_section_isBASIC"
        SetAttr(ctrl, "class", "git_section_isBASIC w-100 h-100 fixed-top")
        AddChild(ctrl, BuildLiteral18())
        AddChild(ctrl, BuildDivIsBasicText())
        AddChild(ctrl, BuildLiteral19())
        AddChild(ctrl, BuildBtnGotoBasic())
        AddChild(ctrl, BuildLiteral20())
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral21() As LiteralControl
        ' Opens the container, body div and first row, then leaves a col-3 cell open. The
        ' terminate button is inserted into that cell, and BuildLiteral22 closes it.
        Return New LiteralControl(vbCrLf & vbCrLf & "    <div class=""container-fluid"">" & vbCrLf & "        <div class=""row"">" & vbCrLf & "            <div class=""header-banner"">Eldatro ist Teil von Calranex</div>" & vbCrLf & "        </div>" & vbCrLf & "        <div class=""body"">" & vbCrLf & vbCrLf & "            <div class=""row"">" & vbCrLf & "                <div class=""col-6""><img src=""assets/logo-eldatro.png"" /></div>" & vbCrLf & "                <div class=""col-3"">")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildBtnTerminateApplication() As Button
        ' No click handler is attached in this tree, so any server-side click handling for this
        ' button has to be hooked up by the base class.
        Dim ctrl As New Button()
        btn_terminateApplication = ctrl
        ctrl.ApplyStyleSheetSkin(Me)
        ctrl.ID = "btn_terminateApplication"
        SetAttr(ctrl, "class", "btn btn-outline-primary btn-w-100")
        ctrl.Text = "Telefon beenden"
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral22() As LiteralControl
        ' Closes the first col-3 cell and opens the second one, which receives the continue
        ' button.
        Return New LiteralControl("</div>" & vbCrLf & "                <div class=""col-3"">")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildBtnContinue() As Button
        Dim ctrl As New Button()
        btn_continue = ctrl
        ctrl.ApplyStyleSheetSkin(Me)
        ctrl.ID = "btn_continue"
        SetAttr(ctrl, "class", "btn btn-primary btn-w-100")
        ctrl.Text = "Fortfahren"
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral23() As LiteralControl
        ' Closes the second col-3 cell and the first row before the two license panels.
        Return New LiteralControl("</div>" & vbCrLf & "            </div>" & vbCrLf & vbCrLf & "            ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral24() As LiteralControl
        ' This panel holds only fixed text with no server control inside. It can therefore only be
        ' shown or hidden as a whole, through div_lic_real_ok.
        Return New LiteralControl(vbCrLf & "                <div class=""div-h2 blue"">Eldatro Softphone Plus wurde aktiviert.</div>" & vbCrLf & "                <div>Bitte drücken Sie den Knopf ""<span class=""blue"">Fortfahren</span>""<br />um den Einrichtungsvorgang abzuschliessen.</div>" & vbCrLf & "                <div>Möglicherweise startet die Software dazu noch einmal neu.</div>" & vbCrLf & "            ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildDivLicRealOk() As HtmlGenericControl
        Dim ctrl As New HtmlGenericControl("div")
        div_lic_real_ok = ctrl
        ' The attribute is set before the ID here, unlike in most builders. The order makes no
        ' difference to the rendered tag.
        SetAttr(ctrl, "class", "row lic-real-ok")
        ctrl.ID = "div_lic_real_ok"
        AddChild(ctrl, BuildLiteral24())
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral25() As LiteralControl
        Return New LiteralControl(vbCrLf & vbCrLf & "            ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral26() As LiteralControl
        ' Opens a row and an inner div. The two lic-basic divs and the first paragraph render
        ' inside them until BuildLiteral32 closes both.
        Return New LiteralControl(vbCrLf & "                <div class=""row"">" & vbCrLf & "                    <div>" & vbCrLf & "                        ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral27() As LiteralControl
        Return New LiteralControl(vbCrLf & "                            Testzeitraum ist abgelaufen" & vbCrLf & "                        ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildDivLicBasicTrue() As HtmlGenericControl
        Dim ctrl As New HtmlGenericControl("div")
        ' div_lic_basic_true and div_lic_basic_false are siblings with opposite class names, each
        ' holding one fixed message. The tree always contains both, so neither is removed here.
        div_lic_basic_true = ctrl
        SetAttr(ctrl, "class", "lic-basic-true")
        ctrl.ID = "div_lic_basic_true"
        AddChild(ctrl, BuildLiteral27())
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral28() As LiteralControl
        Return New LiteralControl(vbCrLf & "                        ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral29() As LiteralControl
        Return New LiteralControl(vbCrLf & "                            Sie befinden sich in der kostenlosen Testphase des Eldatro Softphone Plus, in der Ihnen alle Funktionen der Plus Variante uneingeschränkt zur Verfügung stehen." & vbCrLf & "                        ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildDivLicBasicFalse() As HtmlGenericControl
        Dim ctrl As New HtmlGenericControl("div")
        div_lic_basic_false = ctrl
        SetAttr(ctrl, "class", "lic-basic-false")
        ctrl.ID = "div_lic_basic_false"
        AddChild(ctrl, BuildLiteral29())
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral30() As LiteralControl
        ' Opens a paragraph whose sentence continues into the link text and ends with the period
        ' at the start of BuildLiteral32.
        Return New LiteralControl(vbCrLf & "                        <p>" & vbCrLf & "                            Mit Ablauf der kostenlosen Testphase reduziert sich der Funktionsumfang des Softphones auf die Grundfunktionen der aufgeführten Basic Variante. Einen Vergleich der Varianten finden Sie ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral31() As LiteralControl
        Return New LiteralControl("hier")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLnkVersionComparison() As HtmlAnchor
        Dim ctrl As New HtmlAnchor()
        lnk_versionComparison = ctrl
        ' An href of "#" keeps a click on the page. Because the anchor has a field and an ID,
        ' server code can change its target.
        ctrl.HRef = "#"
        ctrl.ID = "lnk_versionComparison"
        SetAttr(ctrl, "class", "link")
        AddChild(ctrl, BuildLiteral31())
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral32() As LiteralControl
        ' Closes the paragraph, inner div and row opened earlier, then writes a fixed two-column
        ' comparison. The second column and its row stay open, so the countdown wrapper and both
        ' license-info divs render inside them until BuildLiteral38 closes them.
        Return New LiteralControl("." & vbCrLf &
            "                        </p>" & vbCrLf &
            "                        <p>" & vbCrLf &
            "                            Sollten Sie sich innerhalb oder nach Ablauf des Testzeitraums für das kostenpflichte Eldatro Softphone Plus entscheiden, kann ihr Administrator eine Lizenz für Sie im Eldatro Webportal unter AppStore buchen und Ihrem Mitarbeiter zuweisen." & vbCrLf &
            "                        </p>" & vbCrLf &
            "                    </div>" & vbCrLf &
            "                </div>" & vbCrLf &
            "                <div class=""row"">" & vbCrLf &
            "                    <div class=""col-6"">" & vbCrLf &
            "                        <div class=""sub-title-blue"">Eldatro Softphone Plus</div>" & vbCrLf &
            "                        <ul>" & vbCrLf &
            "                            <li>Alle Funktionen der Basic Variante</li>" & vbCrLf &
            "                            <li>Nebenstellen-Kontakte mit Besetztlampenfeldern</li>" & vbCrLf &
            "                            <li>Globale und private Telefonbuchkontakte</li>" & vbCrLf &
            "                            <li>Zusätzliche SIP User</li>" & vbCrLf &
            "                            <li>CTI Steuerung von Calranex Tischtelefonen</li>" & vbCrLf &
            "                            <li>TeamPanel</li>" & vbCrLf &
            "                            <li>Kontaktimport via Outlook</li>" & vbCrLf &
            "                            <li>Kontaktimport via LDAP</li>" & vbCrLf &
            "                            <li>TAPI</li>" & vbCrLf &
            "                        </ul>" & vbCrLf &
            "                    </div>" & vbCrLf &
            "                    <div class=""col-6 sep-vert-gray"">" & vbCrLf &
            "                        <div class=""sub-title-gray"">Eldatro Softphone Basic (kostenlos)</div>" & vbCrLf &
            "                        <ul>" & vbCrLf &
            "                            <li>Softphone Modus</li>" & vbCrLf &
            "                            <li>Basic Call Control Funktionalitäten</li>" & vbCrLf &
            "                            <li>Manuelles Anlegen von Kontakten</li>" & vbCrLf &
            "                            <li>Favoriten</li>" & vbCrLf &
            "                        </ul>" & vbCrLf &
            "                        ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral33() As LiteralControl
        Return New LiteralControl(vbCrLf & "                            ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildDivTrialCountdownHeader() As HtmlGenericControl
        Dim ctrl As New HtmlGenericControl("div")
        div_trialCountdown_header = ctrl
        ctrl.ID = "div_trialCountdown_header"
        SetAttr(ctrl, "class", "div_trialCountdown_header")
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral34() As LiteralControl
        Return New LiteralControl(vbCrLf & "                            ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildDivTrialCountdown() As HtmlGenericControl
        Dim ctrl As New HtmlGenericControl("div")
        div_trialCountdown = ctrl
        ctrl.ID = "div_trialCountdown"
        SetAttr(ctrl, "class", "div_trialCountdown")
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral35() As LiteralControl
        Return New LiteralControl(vbCrLf & "                        ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildDivTrialCountdownWrapper() As HtmlGenericControl
        ' The wrapper holds the countdown header and then the countdown value, separated by
        ' whitespace literals. Both inner divs are empty here and show content only if server code
        ' fills them.
        Dim ctrl As New HtmlGenericControl("div")
        div_trialCountdown_wrapper = ctrl
        SetAttr(ctrl, "class", "div_trialCountdown_wrapper")
        ctrl.ID = "div_trialCountdown_wrapper"
        AddChild(ctrl, BuildLiteral33())
        AddChild(ctrl, BuildDivTrialCountdownHeader())
        AddChild(ctrl, BuildLiteral34())
        AddChild(ctrl, BuildDivTrialCountdown())
        AddChild(ctrl, BuildLiteral35())
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral36() As LiteralControl
        Return New LiteralControl(vbCrLf & "                        ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildDivLicId() As HtmlGenericControl
        Dim ctrl As New HtmlGenericControl("div")
        ' This div shares the div_licInfo class with the next one, so both get the same styling
        ' while keeping separate IDs and fields.
        div_LICID = ctrl
        ctrl.ID = "div_LICID"
        SetAttr(ctrl, "class", "div_licInfo")
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral37() As LiteralControl
        Return New LiteralControl(vbCrLf & "                        ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildDivLicInfo() As HtmlGenericControl
        Dim ctrl As New HtmlGenericControl("div")
        div_licInfo = ctrl
        ctrl.ID = "div_licInfo"
        SetAttr(ctrl, "class", "div_licInfo")
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral38() As LiteralControl
        ' Closes the second comparison column and its row, which BuildLiteral32 left open.
        Return New LiteralControl(vbCrLf & "                    </div>" & vbCrLf & "                </div>" & vbCrLf & "            ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildDivLicRealNok() As HtmlGenericControl
        Dim ctrl As New HtmlGenericControl("div")
        div_lic_real_nok = ctrl
        ' This is the counterpart to div_lic_real_ok. Both panels are always added to the form,
        ' one after the other.
        SetAttr(ctrl, "class", "row lic-real-nok")
        ctrl.ID = "div_lic_real_nok"
        AddChild(ctrl, BuildLiteral26())
        AddChild(ctrl, BuildDivLicBasicTrue())
        AddChild(ctrl, BuildLiteral28())
        AddChild(ctrl, BuildDivLicBasicFalse())
        AddChild(ctrl, BuildLiteral30())
        AddChild(ctrl, BuildLnkVersionComparison())
        AddChild(ctrl, BuildLiteral32())
        AddChild(ctrl, BuildDivTrialCountdownWrapper())
        AddChild(ctrl, BuildLiteral36())
        AddChild(ctrl, BuildDivLicId())
        AddChild(ctrl, BuildLiteral37())
        AddChild(ctrl, BuildDivLicInfo())
        AddChild(ctrl, BuildLiteral38())
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral39() As LiteralControl
        ' Closes the body div and the container-fluid div, which BuildLiteral21 opened.
        Return New LiteralControl(vbCrLf & "        </div>" & vbCrLf & "    </div>" & vbCrLf & "    ")
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildForm1() As HtmlForm
        ' Every button and the hidden field must sit inside this server form. An ASP.NET Button
        ' checks at render time that it is inside one and throws otherwise, and the form also
        ' posts back the hidden field's value.
        Dim ctrl As New HtmlForm()
        form1 = ctrl
        ctrl.ID = "form1"
        AddChild(ctrl, BuildLiteral8())
        AddChild(ctrl, BuildHidSoftphoneSession())
        AddChild(ctrl, BuildLiteral9())
        ' From here on the order is preloader, check section, basic overlay, banner with buttons,
        ' then the two license panels. Later siblings render later in the HTML.
        AddChild(ctrl, BuildGitSectionPreloader())
        AddChild(ctrl, BuildLiteral12())
        AddChild(ctrl, BuildGitCheck())
        AddChild(ctrl, BuildLiteral17())
        AddChild(ctrl, BuildGitSectionIsBasic())
        AddChild(ctrl, BuildLiteral21())
        AddChild(ctrl, BuildBtnTerminateApplication())
        AddChild(ctrl, BuildLiteral22())
        AddChild(ctrl, BuildBtnContinue())
        AddChild(ctrl, BuildLiteral23())
        AddChild(ctrl, BuildDivLicRealOk())
        AddChild(ctrl, BuildLiteral25())
        AddChild(ctrl, BuildDivLicRealNok())
        AddChild(ctrl, BuildLiteral39())
        Return ctrl
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLiteral40() As LiteralControl
        Return New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf)
    End Function

    <DebuggerNonUserCode()>
    Private Sub BuildControlTree(ByVal ctrl As licensing_calranex_v3_mia_license_tfrmlicensesplash_aspx)
        ' The culture is set before any control is created, so culture-dependent work during
        ' building uses it.
        InitializeCulture()
        AddChild(ctrl, BuildLiteral2())
        AddChild(ctrl, BuildHead())
        AddChild(ctrl, BuildLiteral7())
        AddChild(ctrl, BuildForm1())
        AddChild(ctrl, BuildLiteral40())
    End Sub

    <DebuggerNonUserCode()>
    Protected Overrides Sub FrameworkInitialize()
        ' Base initialization has to run before the tree is built, so that the page is ready to
        ' receive children.
        MyBase.FrameworkInitialize()
        BuildControlTree(Me)
        ' Registers the shared list on this instance. This relies on the constructor having filled
        ' _fileDependencies before FrameworkInitialize runs.
        AddWrappedFileDependencies(_fileDependencies)
        ' Turns on request validation for form, query-string and cookie values. The checks run
        ' when those collections are read, so later code that reads them can throw
        ' HttpRequestValidationException on markup-like input.
        Request.ValidateInput()
    End Sub

    <DebuggerNonUserCode()>
    Public Overrides Function GetTypeHashCode() As Integer
        ' Returns the same constant on every call, so all instances report one identical type hash
        ' to the page framework, which uses it, for example, when checking view state.
        Return 731904954
    End Function

    <DebuggerNonUserCode()>
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        ' Only forwards to the base class, so the full page lifecycle, including
        ' FrameworkInitialize above, runs unchanged.
        MyBase.ProcessRequest(context)
    End Sub
End Class
End Namespace
