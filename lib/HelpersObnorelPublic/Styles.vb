Namespace HelpersObnorelPublic

    Public Module Styles

        ''' <summary>Adds a stylesheet link for the file to the page header, in call order ("~/" resolved when asked).</summary>
        Public Sub RegisterStyleFile(page As Page, url As String, resolveUrl As Boolean)
            Dim link As New HtmlControls.HtmlLink
            link.Attributes("rel") = "stylesheet"
            link.Attributes("type") = "text/css"
            link.Href = If(resolveUrl, page.ResolveUrl(url), url)
            page.Header.Controls.Add(link)
        End Sub

    End Module

End Namespace
