' Builds the fixed control tree of a license settings page on top of its code-behind base class,
' so the base can fill in the status, trial countdown and license information areas at run time.
' The constructor records the markup and code-behind files as dependencies once per type, and
' FrameworkInitialize then calls __BuildControlTree, which walks the page top-down. Each builder
' method creates one control, assigns it to an inherited field if the base needs it, appends its
' children through IParserAccessor in markup order, and passes the control to an optional trace
' helper before returning it. The trace helper is looked up once by reflection, and when it cannot
' be loaded every trace call does nothing.
Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace ASP

    ''' <summary>
    ''' Inherits the code-behind class. Fields such as hid_SoftphoneSession, preloader_text and
    ''' div_licenseStatus are assigned through Me but not declared here, so they are inherited
    ''' members that the base class reads after the builders run.
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class licensing_calranex_v3_mia_license_tfrmsettingseditor_aspx
        Inherits Global.licensing_calranex_v3_mia_license_TfrmSettingsEditor

        ''' <summary>
        ''' Shared by every instance of the page. The first constructed instance sets it after
        ''' storing the dependency list, and later instances skip that work.
        ''' </summary>
        Private Shared __initialized As Boolean
        ''' <summary>
        ''' Holds the result of GetWrappedFileDependencies from the first construction.
        ''' FrameworkInitialize hands it to AddWrappedFileDependencies on every request.
        ''' </summary>
        Private Shared __fileDependencies As Object
        ''' <summary>
        ''' Resolved once when the type is first used. It stays Nothing when the helper type or
        ''' method cannot be found, and __PageInspector_SetTraceData checks for that before
        ''' invoking.
        ''' </summary>
        Private Shared __PageInspector_SetTraceDataMethod As MethodInfo = __PageInspector_LoadHelper("SetTraceData")

        <DebuggerNonUserCode()>
        Public Sub New()
            MyBase.New()
            ' Ties this instance to the markup file's app-relative path. This is set on every
            ' construction, unlike the shared dependency list below.
            Me.AppRelativeVirtualPath = "~/licensing/calranex-v3-mia/license_TfrmSettingsEditor.aspx"
            If Not __initialized Then
                ' In VB the bound 1 is the upper index, so the array holds exactly two paths: the
                ' markup file and its code-behind file.
                Dim dependencies(1) As String
                dependencies(0) = "~/licensing/calranex-v3-mia/license_TfrmSettingsEditor.aspx"
                dependencies(1) = "~/licensing/calranex-v3-mia/license_TfrmSettingsEditor.aspx.vb"
                __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
            ' ScriptTimeout is measured in seconds and is assigned on every construction of the
            ' page.
            Me.Server.ScriptTimeout = 30000000
        End Sub

        ''' <summary>
        ''' Returning False stops the framework from wiring Page_Load-style handlers by method name.
        ''' Any handler in the base class must therefore be attached explicitly, for example with
        ''' Handles or AddHandler.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
            Get
                Return False
            End Get
        End Property

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control2() As LiteralControl
            ' The first text rendered by the page: a marker comment, the doctype and the opening
            ' html tag. The head control follows it.
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & "<!--MELVAREX-URL-IS-VALID-->" & vbCrLf & "<!DOCTYPE html>" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf)
            ' The argument array goes to the trace helper unchanged and is not read anywhere else
            ' in this class. It must match the helper's parameter list, or Invoke would fail.
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 156, 99, True})
            Return __ctrl
        End Function

        ''' <summary>
        ''' Type.GetType is called with throwOnError False, so a helper assembly that cannot be
        ''' loaded yields Nothing instead of an exception. GetMethod also yields Nothing when no
        ''' public method has the given name.
        ''' </summary>
        Private Shared Function __PageInspector_LoadHelper(ByVal helperName As String) As MethodInfo
            Dim helperType As Type = Type.GetType("Microsoft.WebTools.BrowserLink.Runtime.WebForms.TraceHelpers, Microsoft.WebTools.BrowserLink.Tracing, Version=16.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", False, False)
            If helperType IsNot Nothing Then
                Return helperType.GetMethod(helperName)
            Else
                Return Nothing
            End If
        End Function

        Private Sub __PageInspector_SetTraceData(ByVal parameters As Object())
            ' Guards against the helper being unavailable, which turns every tracing call in the
            ' builders into a no-op.
            If __PageInspector_SetTraceDataMethod IsNot Nothing Then
                ' The target is Nothing because the helper is called as a shared (static) method.
                __PageInspector_SetTraceDataMethod.Invoke(Nothing, parameters)
            End If
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control4() As HtmlTitle
            ' The title element is created empty. Any title text must come from elsewhere.
            Dim __ctrl As HtmlTitle = New HtmlTitle()
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 282, 15, False})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control5() As HtmlMeta
            Dim __ctrl As HtmlMeta = New HtmlMeta()
            ' The attribute is written through IAttributeAccessor, so it appears verbatim as
            ' http-equiv on the rendered meta tag next to the charset content below.
            CType(__ctrl, IAttributeAccessor).SetAttribute("http-equiv", "content-type")
            __ctrl.Content = "text/html; charset=utf-8"
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 300, 69, False})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control6() As HtmlMeta
            Dim __ctrl As HtmlMeta = New HtmlMeta()
            ' A viewport meta tag for responsive layout. It is the third and last child appended
            ' to the head.
            __ctrl.Name = "viewport"
            __ctrl.Content = "width=device-width, initial-scale=1, shrink-to-fit=no"
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 372, 88, False})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control3() As HtmlHead
            ' Children are appended through IParserAccessor in the order title, content-type meta,
            ' viewport meta, and they render in that order.
            Dim __ctrl As HtmlHead = New HtmlHead("head")
            Dim __ctrl1 As HtmlTitle = Me.__BuildControl__control4()
            Dim __parser As IParserAccessor = __ctrl
            __parser.AddParsedSubObject(__ctrl1)
            Dim __ctrl2 As HtmlMeta = Me.__BuildControl__control5()
            __parser.AddParsedSubObject(__ctrl2)
            Dim __ctrl3 As HtmlMeta = Me.__BuildControl__control6()
            __parser.AddParsedSubObject(__ctrl3)
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 255, 214, False})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control7() As LiteralControl
            ' Opens the body element, which is rendered between the head and the form.
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 469, 14, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control8() As LiteralControl
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 515, 8, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlhid_SoftphoneSession() As HiddenField
            ' The hidden field is placed inside form1, so its value is posted back with the form.
            ' It is also assigned to the inherited field so the base class can read or set it.
            Dim __ctrl As HiddenField = New HiddenField()
            Me.hid_SoftphoneSession = __ctrl
            __ctrl.ID = "hid_SoftphoneSession"
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 523, 60, False})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control9() As LiteralControl
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & "        " & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 583, 16, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control10() As LiteralControl
            ' A static background layer and spinner image for the loading overlay. The relative
            ' image path is resolved by the browser against the page URL.
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & "        <div class=""preloader_bg w-100 h-100""></div>" & vbCrLf & "        <img class=""preloader_image git_common_center"" src=""assets/svg_801_preloader.svg"" />" & vbCrLf & "        ")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 702, 158, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlpreloader_text() As HtmlGenericControl
            ' Created with no content and exposed through an inherited field, so any preloader
            ' message has to be set by the base class.
            Dim __ctrl As HtmlGenericControl = New HtmlGenericControl("div")
            Me.preloader_text = __ctrl
            __ctrl.ID = "preloader_text"
            CType(__ctrl, IAttributeAccessor).SetAttribute("class", "preloader_text git_common_center")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 860, 87, False})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control11() As LiteralControl
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 947, 6, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlgit_section_preloader() As HtmlGenericControl
            ' The overlay section holds three children in order: the static background and image
            ' literal, preloader_text, and a trailing whitespace literal.
            Dim __ctrl As HtmlGenericControl = New HtmlGenericControl("section")
            Me.git_section_preloader = __ctrl
            __ctrl.ID = "git_section_preloader"
            CType(__ctrl, IAttributeAccessor).SetAttribute("class", "git_section_preloader w-100 h-100 fixed-top")
            Dim __ctrl1 As LiteralControl = Me.__BuildControl__control10()
            Dim __parser As IParserAccessor = __ctrl
            __parser.AddParsedSubObject(__ctrl1)
            Dim __ctrl2 As HtmlGenericControl = Me.__BuildControlpreloader_text()
            __parser.AddParsedSubObject(__ctrl2)
            Dim __ctrl3 As LiteralControl = Me.__BuildControl__control11()
            __parser.AddParsedSubObject(__ctrl3)
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 599, 364, False})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control12() As LiteralControl
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & "        " & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 963, 16, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control13() As LiteralControl
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & "        ")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 1036, 10, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control14() As LiteralControl
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & "            ")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 1115, 14, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlspan_check() As HtmlGenericControl
            ' An empty span. It is reachable from code only through the span_check field.
            Dim __ctrl As HtmlGenericControl = New HtmlGenericControl("span")
            Me.span_check = __ctrl
            __ctrl.ID = "span_check"
            CType(__ctrl, IAttributeAccessor).SetAttribute("class", "span_check")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 1129, 58, False})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control15() As LiteralControl
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & "        ")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 1187, 10, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldiv_check_wrapper() As HtmlGenericControl
            ' The middle level of the nesting git_check, div_check_wrapper, span_check. Its
            ' children are whitespace, the span and whitespace.
            Dim __ctrl As HtmlGenericControl = New HtmlGenericControl("div")
            Me.div_check_wrapper = __ctrl
            __ctrl.ID = "div_check_wrapper"
            CType(__ctrl, IAttributeAccessor).SetAttribute("class", "div_check_wrapper")
            Dim __ctrl1 As LiteralControl = Me.__BuildControl__control14()
            Dim __parser As IParserAccessor = __ctrl
            __parser.AddParsedSubObject(__ctrl1)
            Dim __ctrl2 As HtmlGenericControl = Me.__BuildControlspan_check()
            __parser.AddParsedSubObject(__ctrl2)
            Dim __ctrl3 As LiteralControl = Me.__BuildControl__control15()
            __parser.AddParsedSubObject(__ctrl3)
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 1046, 157, False})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control16() As LiteralControl
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 1203, 6, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlgit_check() As HtmlGenericControl
            ' Outer section of the check block. It is appended to form1 after the preloader
            ' section and before the static header markup.
            Dim __ctrl As HtmlGenericControl = New HtmlGenericControl("section")
            Me.git_check = __ctrl
            __ctrl.ID = "git_check"
            CType(__ctrl, IAttributeAccessor).SetAttribute("class", "git_check")
            Dim __ctrl1 As LiteralControl = Me.__BuildControl__control13()
            Dim __parser As IParserAccessor = __ctrl
            __parser.AddParsedSubObject(__ctrl1)
            Dim __ctrl2 As HtmlGenericControl = Me.__BuildControldiv_check_wrapper()
            __parser.AddParsedSubObject(__ctrl2)
            Dim __ctrl3 As LiteralControl = Me.__BuildControl__control16()
            __parser.AddParsedSubObject(__ctrl3)
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 979, 240, False})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control17() As LiteralControl
            ' Static header banner and logo. It opens the container-fluid and body divs and leaves
            ' both open; the literal built by __BuildControl__control24 closes them.
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & vbCrLf & "    <div class=""container-fluid"">" & vbCrLf & "        <div class=""row"">" & vbCrLf & "            <div class=""header-banner"">Eldatro ist Teil von Calranex</div>" & vbCrLf & "        </div>" & vbCrLf & "        <div class=""body"">" & vbCrLf & "            <div class=""row"">" & vbCrLf & "                <div class=""col""><img src=""assets/logo-eldatro.png"" /></div>" & vbCrLf & "            </div>" & vbCrLf & "            ")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 1219, 326, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldiv_licenseStatus() As HtmlGenericControl
            ' An empty status row whose content and visibility are left to the base class.
            Dim __ctrl As HtmlGenericControl = New HtmlGenericControl("div")
            Me.div_licenseStatus = __ctrl
            __ctrl.ID = "div_licenseStatus"
            CType(__ctrl, IAttributeAccessor).SetAttribute("class", "row div_licenseStatus")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 1545, 79, False})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control18() As LiteralControl
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & "            ")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 1624, 14, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldiv_licenseIsTrial() As HtmlGenericControl
            ' Carries the div_licenseStatus class plus two extra classes, so it shares that
            ' styling with the status row while rendering as a separate element.
            Dim __ctrl As HtmlGenericControl = New HtmlGenericControl("div")
            Me.div_licenseIsTrial = __ctrl
            __ctrl.ID = "div_licenseIsTrial"
            CType(__ctrl, IAttributeAccessor).SetAttribute("class", "row div_licenseStatus green ok")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 1638, 89, False})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control19() As LiteralControl
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & "            ")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 1727, 14, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control20() As LiteralControl
            ' A fixed heading rendered inside the countdown wrapper, just before the countdown
            ' div.
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & "                <div class=""div_trialCountdown_header"">Testphase endet in:</div>" & vbCrLf & "                ")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 1832, 100, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldiv_trialCountdown() As HtmlGenericControl
            ' The countdown element itself starts empty, so its value must be filled in from code.
            Dim __ctrl As HtmlGenericControl = New HtmlGenericControl("div")
            Me.div_trialCountdown = __ctrl
            __ctrl.ID = "div_trialCountdown"
            CType(__ctrl, IAttributeAccessor).SetAttribute("class", "div_trialCountdown")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 1932, 77, False})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control21() As LiteralControl
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & "            ")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 2009, 14, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldiv_trialCountdown_wrapper() As HtmlGenericControl
            Dim __ctrl As HtmlGenericControl = New HtmlGenericControl("div")
            Me.div_trialCountdown_wrapper = __ctrl
            ' Here the class attribute is set before the ID, the reverse of the other builders.
            ' The order has no effect because both are set before the control joins any parent.
            CType(__ctrl, IAttributeAccessor).SetAttribute("class", "row div_trialCountdown_wrapper")
            __ctrl.ID = "div_trialCountdown_wrapper"
            ' Children are appended in this order: heading literal, countdown div, whitespace
            ' literal.
            Dim __ctrl1 As LiteralControl = Me.__BuildControl__control20()
            Dim __parser As IParserAccessor = __ctrl
            __parser.AddParsedSubObject(__ctrl1)
            Dim __ctrl2 As HtmlGenericControl = Me.__BuildControldiv_trialCountdown()
            __parser.AddParsedSubObject(__ctrl2)
            Dim __ctrl3 As LiteralControl = Me.__BuildControl__control21()
            __parser.AddParsedSubObject(__ctrl3)
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 1741, 288, False})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control22() As LiteralControl
            ' Opens a row div that stays open across div_LICID and div_licInfo and is closed by
            ' the __BuildControl__control24 literal.
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & "            <div class=""row"">" & vbCrLf & "                ")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 2029, 49, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldiv_LICID() As HtmlGenericControl
            Dim __ctrl As HtmlGenericControl = New HtmlGenericControl("div")
            ' Uses the same class as div_licInfo, so both information blocks share styling. Each
            ' is addressed in code through its own field.
            Me.div_LICID = __ctrl
            __ctrl.ID = "div_LICID"
            CType(__ctrl, IAttributeAccessor).SetAttribute("class", "div_licInfo")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 2078, 61, False})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control23() As LiteralControl
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & "                ")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 2139, 18, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldiv_licInfo() As HtmlGenericControl
            Dim __ctrl As HtmlGenericControl = New HtmlGenericControl("div")
            ' The second information block in the same row, also created empty.
            Me.div_licInfo = __ctrl
            __ctrl.ID = "div_licInfo"
            CType(__ctrl, IAttributeAccessor).SetAttribute("class", "div_licInfo")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 2157, 63, False})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control24() As LiteralControl
            ' Closes three divs in order: the row opened by __BuildControl__control22, then the
            ' body and container-fluid divs opened by __BuildControl__control17. Reordering or
            ' removing any of those three literals would unbalance the markup.
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & "            </div>" & vbCrLf & "        </div>" & vbCrLf & "    </div>" & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 2220, 54, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlform1() As HtmlForm
            ' The form holds seventeen children appended in markup order. All named server
            ' controls on the page sit inside it, except the head controls.
            Dim __ctrl As HtmlForm = New HtmlForm()
            Me.form1 = __ctrl
            __ctrl.ID = "form1"
            Dim __ctrl1 As LiteralControl = Me.__BuildControl__control8()
            Dim __parser As IParserAccessor = __ctrl
            __parser.AddParsedSubObject(__ctrl1)
            ' Built before the overlay and content sections, so the hidden field is rendered first
            ' inside the form.
            Dim __ctrl2 As HiddenField = Me.__BuildControlhid_SoftphoneSession()
            __parser.AddParsedSubObject(__ctrl2)
            Dim __ctrl3 As LiteralControl = Me.__BuildControl__control9()
            __parser.AddParsedSubObject(__ctrl3)
            Dim __ctrl4 As HtmlGenericControl = Me.__BuildControlgit_section_preloader()
            __parser.AddParsedSubObject(__ctrl4)
            Dim __ctrl5 As LiteralControl = Me.__BuildControl__control12()
            __parser.AddParsedSubObject(__ctrl5)
            Dim __ctrl6 As HtmlGenericControl = Me.__BuildControlgit_check()
            __parser.AddParsedSubObject(__ctrl6)
            Dim __ctrl7 As LiteralControl = Me.__BuildControl__control17()
            __parser.AddParsedSubObject(__ctrl7)
            Dim __ctrl8 As HtmlGenericControl = Me.__BuildControldiv_licenseStatus()
            __parser.AddParsedSubObject(__ctrl8)
            Dim __ctrl9 As LiteralControl = Me.__BuildControl__control18()
            __parser.AddParsedSubObject(__ctrl9)
            Dim __ctrl10 As HtmlGenericControl = Me.__BuildControldiv_licenseIsTrial()
            __parser.AddParsedSubObject(__ctrl10)
            Dim __ctrl11 As LiteralControl = Me.__BuildControl__control19()
            __parser.AddParsedSubObject(__ctrl11)
            Dim __ctrl12 As HtmlGenericControl = Me.__BuildControldiv_trialCountdown_wrapper()
            __parser.AddParsedSubObject(__ctrl12)
            Dim __ctrl13 As LiteralControl = Me.__BuildControl__control22()
            __parser.AddParsedSubObject(__ctrl13)
            Dim __ctrl14 As HtmlGenericControl = Me.__BuildControldiv_LICID()
            __parser.AddParsedSubObject(__ctrl14)
            Dim __ctrl15 As LiteralControl = Me.__BuildControl__control23()
            __parser.AddParsedSubObject(__ctrl15)
            Dim __ctrl16 As HtmlGenericControl = Me.__BuildControldiv_licInfo()
            __parser.AddParsedSubObject(__ctrl16)
            Dim __ctrl17 As LiteralControl = Me.__BuildControl__control24()
            __parser.AddParsedSubObject(__ctrl17)
            ' This trace call runs only after all seventeen children have been appended, so the
            ' helper receives the completed form.
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 483, 1798, False})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control25() As LiteralControl
            ' Closes the body and html elements and is the last child appended to the page.
            Dim __ctrl As LiteralControl = New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>")
            Me.__PageInspector_SetTraceData(New Object() {__ctrl, Nothing, 2281, 18, True})
            Return __ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControlTree(ByVal __ctrl As licensing_calranex_v3_mia_license_tfrmsettingseditor_aspx)
            ' Runs before any control is built, so culture settings are in effect while the tree
            ' is created.
            Me.InitializeCulture()
            Dim __ctrl1 As LiteralControl = Me.__BuildControl__control2()
            Dim __parser As IParserAccessor = __ctrl
            __parser.AddParsedSubObject(__ctrl1)
            Dim __ctrl2 As HtmlHead = Me.__BuildControl__control3()
            __parser.AddParsedSubObject(__ctrl2)
            Dim __ctrl3 As LiteralControl = Me.__BuildControl__control7()
            __parser.AddParsedSubObject(__ctrl3)
            Dim __ctrl4 As HtmlForm = Me.__BuildControlform1()
            __parser.AddParsedSubObject(__ctrl4)
            Dim __ctrl5 As LiteralControl = Me.__BuildControl__control25()
            __parser.AddParsedSubObject(__ctrl5)
        End Sub

        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            ' The base initialization must run first. The tree is then built, the shared
            ' dependencies are registered, and request validation is switched on.
            MyBase.FrameworkInitialize()
            Me.__BuildControlTree(Me)
            Me.AddWrappedFileDependencies(__fileDependencies)
            ' ValidateInput turns on request validation, so checks run when the form, query string
            ' and cookie collections are read later in the request.
            Me.Request.ValidateInput()
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            ' Returns a fixed constant. The framework uses the page's type hash code when it
            ' checks view state.
            Return 749864116
        End Function

        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            ' Passes straight to the base implementation, which runs the page lifecycle that
            ' includes FrameworkInitialize.
            MyBase.ProcessRequest(context)
        End Sub

    End Class

End Namespace
