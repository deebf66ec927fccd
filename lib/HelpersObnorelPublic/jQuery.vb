Namespace HelpersObnorelPublic

    Public Module jQuery

        ''' <summary>
        ''' A $.ajax GET call (JSON answer, no cache) to the URL ("~/" resolved for the browser). timeout
        ''' is in seconds; formData holds entries of the data object (e.g. "'form_data': function(){...}");
        ''' onSuccess sees data, onError and onComplete see xhr. Empty parts are left out.
        ''' </summary>
        Public Function jQueryAjax(url As String, timeout As String, formData As String, onSuccess As String, onError As String, onComplete As String) As System.Text.StringBuilder
            Dim path As String = url
            Dim query As String = ""
            If url.Contains("?") Then
                path = url.Substring(0, url.IndexOf("?"c))
                query = url.Substring(url.IndexOf("?"c))
            End If
            If path.StartsWith("~/") Then path = VirtualPathUtility.ToAbsolute(path)

            Dim js As New System.Text.StringBuilder
            js.AppendLine("$.ajax({")
            js.AppendFormat("  url: '{0}',", HttpUtility.JavaScriptStringEncode(path & query)).AppendLine()
            js.AppendLine("  type: 'GET',")
            js.AppendLine("  dataType: 'json',")
            js.AppendLine("  cache: false,")
            js.AppendFormat("  timeout: {0} * 1000,", timeout).AppendLine()
            If Not String.IsNullOrEmpty(formData) Then js.AppendFormat("  data: {{ {0} }},", formData).AppendLine()
            If Not String.IsNullOrEmpty(onError) Then js.AppendFormat("  error: function(xhr, textStatus, errorThrown) {{ {0} }},", onError).AppendLine()
            If Not String.IsNullOrEmpty(onComplete) Then js.AppendFormat("  complete: function(xhr, textStatus) {{ {0} }},", onComplete).AppendLine()
            js.AppendFormat("  success: function(data, textStatus, xhr) {{ {0} }}", onSuccess).AppendLine()
            js.AppendLine("});")
            Return js
        End Function

    End Module

End Namespace
