Namespace HelpersObnorelPublic

    Public Module Scripts

        ''' <summary>Adds a script tag for the file to the page header, in call order ("~/" resolved when asked).</summary>
        Public Sub RegisterFileHeader(page As Page, url As String, resolveUrl As Boolean)
            Dim script As New HtmlControls.HtmlGenericControl("script")
            script.Attributes("type") = "text/javascript"
            script.Attributes("src") = If(resolveUrl, page.ResolveUrl(url), url)
            page.Header.Controls.Add(script)
        End Sub

        ''' <summary>Registers the script to run at the end of the current page's form.</summary>
        Public Sub RegStartupScript(script As String, key As String)
            Dim page As Page = CType(HttpContext.Current.Handler, Page)
            page.ClientScript.RegisterStartupScript(page.GetType, key, script, True)
        End Sub

    End Module

End Namespace
