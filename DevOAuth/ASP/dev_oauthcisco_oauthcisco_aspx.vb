' Builds this page's fixed control tree and ties it into the request pipeline. The constructor
' records the app-relative path, registers the markup and code-behind files as dependencies only
' once per type through a shared flag, and raises the script timeout. FrameworkInitialize runs the
' base setup and then __BuildControlTree, which creates each control through its own builder and
' adds it to the page in markup order: the opening literal, the head with its title, the
' body-start literal, form1 holding an empty div, and the closing literal. Every builder passes
' the new control to an optional tracing method that is found by reflection once, when the type's
' shared fields are initialized.
Namespace ASP
    ''' <summary>
    ''' This is the page class ASP.NET serves for oAuthCalranex.aspx. It inherits the code-behind,
    ''' whose Init handler sends the POST request.
    ''' </summary>
    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class dev_oauthcisco_oauthcisco_aspx
        Inherits Global.dev_oAuthCalranex_oAuthCalranex

        ''' <summary>
        ''' Shared by all instances; it is set once the dependency list exists, so later page
        ''' instances skip rebuilding it.
        ''' </summary>
        Private Shared __initialized As Boolean
        ''' <summary>
        ''' Holds the wrapped dependency list from GetWrappedFileDependencies; it is filled on the
        ''' first construction and reused by FrameworkInitialize on every request.
        ''' </summary>
        Private Shared __fileDependencies As Object
        ''' <summary>
        ''' Resolved when the type's shared fields initialize. It stays Nothing if the tracing
        ''' helper type or its SetTraceData method cannot be found, which makes every trace call do
        ''' nothing.
        ''' </summary>
        Private Shared __PageInspector_SetTraceDataMethod As System.Reflection.MethodInfo = __PageInspector_LoadHelper("SetTraceData")

        <DebuggerNonUserCode()>
        Public Sub New()
            Me.AppRelativeVirtualPath = "~/dev/oAuthCalranex/oAuthCalranex.aspx"
            If Not __initialized Then
                Dim dependencies(1) As String
                dependencies(0) = "~/dev/oAuthCalranex/oAuthCalranex.aspx"
                dependencies(1) = "~/dev/oAuthCalranex/oAuthCalranex.aspx.vb"
                __fileDependencies = GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
            ' ScriptTimeout is measured in seconds, so 30000000 allows about 347 days per request.
            Server.ScriptTimeout = 30000000
        End Sub

        ''' <summary>
        ''' False turns off name-based wiring of Page_ handlers. The code-behind attaches its Init
        ''' handler with a Handles clause, so that handler still runs.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control2() As System.Web.UI.LiteralControl
            Dim literal As New System.Web.UI.LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html>" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf)
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 116, 68, True})
            Return literal
        End Function

        Private Shared Function __PageInspector_LoadHelper(helperName As String) As System.Reflection.MethodInfo
            ' throwOnError False makes GetType return Nothing instead of throwing when the
            ' assembly cannot be loaded; the second False keeps the name match case-sensitive.
            Dim helperType As Type = Type.GetType("Microsoft.WebTools.BrowserLink.Runtime.WebForms.TraceHelpers, Microsoft.WebTools.BrowserLink.Tracing, Version=16.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", False, False)
            If helperType IsNot Nothing Then
                Return helperType.GetMethod(helperName)
            Else
                Return Nothing
            End If
        End Function

        Private Sub __PageInspector_SetTraceData(parameters As Object())
            ' The method is invoked as a shared one with a Nothing target; the call is skipped
            ' without error when no helper was found.
            If __PageInspector_SetTraceDataMethod IsNot Nothing Then
                __PageInspector_SetTraceDataMethod.Invoke(Nothing, parameters)
            End If
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control4() As System.Web.UI.HtmlControls.HtmlTitle
            Dim title As New System.Web.UI.HtmlControls.HtmlTitle()
            Me.__PageInspector_SetTraceData(New Object() {title, Nothing, 211, 15, False})
            Return title
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control3() As System.Web.UI.HtmlControls.HtmlHead
            Dim head As New System.Web.UI.HtmlControls.HtmlHead("head")
            Dim title As System.Web.UI.HtmlControls.HtmlTitle = __BuildControl__control4()
            Dim parser As System.Web.UI.IParserAccessor = head
            ' AddParsedSubObject makes the title a child of the head, so it renders inside the
            ' head element.
            parser.AddParsedSubObject(title)
            Me.__PageInspector_SetTraceData(New Object() {head, Nothing, 184, 51, False})
            Return head
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control5() As System.Web.UI.LiteralControl
            Dim literal As New System.Web.UI.LiteralControl(vbCrLf & "<body>" & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 235, 14, True})
            Return literal
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control6() As System.Web.UI.LiteralControl
            Dim literal As New System.Web.UI.LiteralControl(vbCrLf & "        <div>" & vbCrLf & "        </div>" & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 281, 37, True})
            Return literal
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlform1() As System.Web.UI.HtmlControls.HtmlForm
            Dim form As New System.Web.UI.HtmlControls.HtmlForm()
            ' Stores the form in the page's form1 field before its children are added, giving page
            ' code a typed reference to it.
            form1 = form
            form.ID = "form1"
            Dim literal As System.Web.UI.LiteralControl = __BuildControl__control6()
            Dim parser As System.Web.UI.IParserAccessor = form
            parser.AddParsedSubObject(literal)
            Me.__PageInspector_SetTraceData(New Object() {form, Nothing, 249, 76, False})
            Return form
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control7() As System.Web.UI.LiteralControl
            Dim literal As New System.Web.UI.LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf)
            Me.__PageInspector_SetTraceData(New Object() {literal, Nothing, 325, 20, True})
            Return literal
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControlTree(__ctrl As dev_oauthcisco_oauthcisco_aspx)
            InitializeCulture()
            Dim header As System.Web.UI.LiteralControl = __BuildControl__control2()
            Dim head As System.Web.UI.HtmlControls.HtmlHead
            Dim bodyStart As System.Web.UI.LiteralControl
            Dim form As System.Web.UI.HtmlControls.HtmlForm
            Dim footer As System.Web.UI.LiteralControl
            Dim parser As System.Web.UI.IParserAccessor = __ctrl
            ' Children render in the order they are added, so these five calls fix the HTML
            ' sequence; reordering them would misplace the head, body or closing tags.
            parser.AddParsedSubObject(header)
            head = __BuildControl__control3()
            parser.AddParsedSubObject(head)
            bodyStart = __BuildControl__control5()
            parser.AddParsedSubObject(bodyStart)
            form = __BuildControlform1()
            parser.AddParsedSubObject(form)
            footer = __BuildControl__control7()
            parser.AddParsedSubObject(footer)
        End Sub

        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            __BuildControlTree(Me)
            ' The shared list is already filled here because the page constructor always runs
            ' before FrameworkInitialize.
            AddWrappedFileDependencies(__fileDependencies)
            ' Turns on request validation, so Form, QueryString and Cookies values are checked for
            ' markup-like content when they are first read.
            Request.ValidateInput()
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            Return -1616687229
        End Function

        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(context As System.Web.HttpContext)
            ' Passes straight to the base Page pipeline, which calls FrameworkInitialize and then
            ' raises Init and the later page events.
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
