Namespace HelpersObnorelPublic

    Public Module HTTP

        Public Enum ResponseType
            Download
            Binary
            TextXml
            TextPlain
            TextHtml
            Json
        End Enum

        Private Function ContentType(type As ResponseType) As String
            Select Case type
                Case ResponseType.TextXml : Return "text/xml"
                Case ResponseType.TextPlain : Return "text/plain"
                Case ResponseType.TextHtml : Return "text/html"
                Case ResponseType.Json : Return "application/json"
                Case Else : Return "application/octet-stream"
            End Select
        End Function

        ''' <summary>Writes the bytes as the whole answer of the current request and ends it.</summary>
        Public Sub ResponseBYTE(data As Byte(), fileName As String, type As ResponseType, encoding As System.Text.Encoding,
                                Optional withFileName As Boolean = True, Optional endResponse As Boolean = True)
            Dim response As HttpResponse = HttpContext.Current.Response
            response.Clear()
            response.ContentType = ContentType(type)
            response.ContentEncoding = encoding
            If withFileName Then
                response.AddHeader("Content-Disposition", If(type = ResponseType.Download, "attachment; ", "inline; ") & "filename=" & fileName)
            End If
            If data IsNot Nothing Then response.BinaryWrite(data)
            If endResponse Then response.End()
        End Sub

    End Module

End Namespace
