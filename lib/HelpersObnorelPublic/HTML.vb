Namespace HelpersObnorelPublic

    Public Module HTML

        ''' <summary>Adds the space-separated classes to the control's class attribute (each once).</summary>
        Public Sub AddCssClass(control As HtmlControls.HtmlControl, cssClass As String)
            ' A missing class attribute counts as empty; dropping empty entries means runs of
            ' spaces do not create blank names.
            Dim classes As New List(Of String)(If(control.Attributes("class"), "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
            For Each name As String In cssClass.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                ' The comparison is case-sensitive, e.g. class "a  b" plus "b c" becomes "a b c".
                If Not classes.Contains(name) Then classes.Add(name)
            Next
            control.Attributes("class") = String.Join(" ", classes)
        End Sub

    End Module

End Namespace
