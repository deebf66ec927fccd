Namespace HelpersObnorelPublic

    Public Module json

        ''' <summary>Writes the object as JSON (application/json, UTF-8) as the whole answer of the current request and ends it.</summary>
        Public Sub ResponseJSonObject(obj As Object)
            Dim text As String = New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(obj)
            HTTP.ResponseBYTE(System.Text.Encoding.UTF8.GetBytes(text), "", HTTP.ResponseType.Json, System.Text.Encoding.UTF8, False)
        End Sub

    End Module

End Namespace
