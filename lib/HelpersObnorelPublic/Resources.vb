Namespace HelpersObnorelPublic

    Public Module Resources

        ''' <summary>
        ''' The resource string named "{name}_{index}" (e.g. license_ENUMSTR_9001), or defaultValue when
        ''' it is missing or empty; HTML-encoded when asked.
        ''' </summary>
        Public Function GetString(rm As System.Resources.ResourceManager, name As String, defaultValue As String, index As Integer, htmlEncode As Boolean) As String
            Dim value As String = Nothing
            Try
                value = rm.GetString(String.Format("{0}_{1}", name, index))
            Catch ex As System.Resources.MissingManifestResourceException
            End Try
            If String.IsNullOrEmpty(value) Then value = defaultValue
            Return If(htmlEncode, HttpUtility.HtmlEncode(value), value)
        End Function

    End Module

End Namespace
