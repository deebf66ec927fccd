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

        Private Const EndedKey As String = "HelpersObnorelPublic.HTTP.ResponseEnded"

        Private Function ContentType(type As ResponseType) As String
            Select Case type
                Case ResponseType.TextXml : Return "text/xml"
                Case ResponseType.TextPlain : Return "text/plain"
                Case ResponseType.TextHtml : Return "text/html"
                Case ResponseType.Json : Return "application/json"
                Case Else : Return "application/octet-stream"
            End Select
        End Function

        ''' <summary>
        ''' Writes the bytes as the whole answer of the current request and ends it. Once an answer was
        ''' ended here, later calls in the same request only end it again: Response.End aborts the
        ''' thread, and callers that catch every exception would otherwise replace the answer.
        ''' </summary>
        Public Sub ResponseBYTE(data As Byte(), fileName As String, type As ResponseType, encoding As System.Text.Encoding,
                                Optional withFileName As Boolean = True, Optional endResponse As Boolean = True)
            Dim response As HttpResponse = HttpContext.Current.Response
            If HttpContext.Current.Items.Contains(EndedKey) Then
                FinishResponse(response)
                Return
            End If
            If endResponse Then HttpContext.Current.Items(EndedKey) = True
            response.Clear()
            response.ContentType = ContentType(type)
            response.ContentEncoding = encoding
            If withFileName Then
                response.AddHeader("Content-Disposition", If(type = ResponseType.Download, "attachment; ", "inline; ") & "filename=" & fileName)
            End If
            If data IsNot Nothing Then response.BinaryWrite(data)
            If endResponse Then
                response.Flush()
                FinishResponse(response)
            End If
        End Sub

        ''' <summary>
        ''' Ends the answer. A handler (.ashx) answers as its last step: its request completes without
        ''' Response.End, whose thread abort Mono may deliver late, into the next request of the thread.
        ''' Pages and the application's own events end with Response.End, as the code after them relies on.
        ''' </summary>
        Private Sub FinishResponse(response As HttpResponse)
            Dim handler As IHttpHandler = HttpContext.Current.CurrentHandler
            If handler Is Nothing OrElse TypeOf handler Is System.Web.UI.Page Then
                response.End()
            Else
                response.SuppressContent = True
                HttpContext.Current.ApplicationInstance.CompleteRequest()
            End If
        End Sub

        ''' <summary>Writes the text (UTF-8, text/plain) as the whole answer of the current request and ends it.</summary>
        Public Sub ResponseString(text As String)
            ResponseBYTE(System.Text.Encoding.UTF8.GetBytes(If(text, "")), "", ResponseType.TextPlain, System.Text.Encoding.UTF8, False)
        End Sub

        ''' <summary>The query ("?a=1&amp;b=2") without the named parameter (any case); "" when nothing is left.</summary>
        Public Function RemoveQueryParam(query As String, name As String) As String
            Dim kept As New List(Of String)
            For Each pair As String In If(query, "").TrimStart("?"c).Split("&"c)
                If pair = "" Then Continue For
                Dim key As String = pair.Split("="c)(0)
                If Not String.Equals(HttpUtility.UrlDecode(key), name, StringComparison.OrdinalIgnoreCase) Then kept.Add(pair)
            Next
            Return If(kept.Count = 0, "", "?" & String.Join("&", kept))
        End Function

        ''' <summary>GETs the URL and returns the body as text. statusCode gets the answer's status,
        ''' NotFound when no answer came.</summary>
        Public Function ReadFromURL(ByRef statusCode As Net.HttpStatusCode, url As String, timeoutSeconds As Integer) As String
            Dim request As Net.HttpWebRequest = CType(Net.WebRequest.Create(url), Net.HttpWebRequest)
            request.Timeout = timeoutSeconds * 1000
            request.ReadWriteTimeout = timeoutSeconds * 1000
            Dim data As Byte() = ReadResponse(request, statusCode, Nothing)
            Return If(data Is Nothing, "", System.Text.Encoding.UTF8.GetString(data))
        End Function

        ''' <summary>GETs the URL (with credentials when userName is given) and returns the body;
        ''' Nothing with the reason in errorString on failure.</summary>
        Public Function RequestBytes(url As String, userName As String, password As String, domain As String,
                                     timeoutSeconds As Integer, ByRef errorString As String) As Byte()
            Dim request As Net.HttpWebRequest = CType(Net.WebRequest.Create(url), Net.HttpWebRequest)
            request.Timeout = timeoutSeconds * 1000
            request.ReadWriteTimeout = timeoutSeconds * 1000
            If Not String.IsNullOrEmpty(userName) Then request.Credentials = New Net.NetworkCredential(userName, password, domain)
            Dim statusCode As Net.HttpStatusCode
            Dim ex As Exception = Nothing
            Dim data As Byte() = ReadResponse(request, statusCode, ex)
            errorString = If(ex Is Nothing, String.Empty, ex.Message)
            Return If(ex Is Nothing, data, Nothing)
        End Function

        ''' <summary>POSTs the bytes (application/octet-stream) to the URL. Returns the answer's body,
        ''' status (NotFound when no answer came) and the exception of a failure.</summary>
        Public Sub RequestPostFromURL(url As String, data As Byte(), timeoutSeconds As Integer, ByRef responseData As Byte(),
                                      ByRef statusCode As Net.HttpStatusCode, ByRef exception As Exception)
            responseData = Nothing
            exception = Nothing
            Try
                Dim request As Net.HttpWebRequest = CType(Net.WebRequest.Create(url), Net.HttpWebRequest)
                request.Method = "POST"
                request.ContentType = "application/octet-stream"
                request.Timeout = timeoutSeconds * 1000
                request.ReadWriteTimeout = timeoutSeconds * 1000
                request.ContentLength = data.Length
                Using stream = request.GetRequestStream()
                    stream.Write(data, 0, data.Length)
                End Using
                responseData = ReadResponse(request, statusCode, exception)
            Catch ex As Exception
                statusCode = Net.HttpStatusCode.NotFound
                exception = ex
            End Try
        End Sub

        ''' <summary>Sends the request and reads the whole body, also of an error answer.</summary>
        Private Function ReadResponse(request As Net.HttpWebRequest, ByRef statusCode As Net.HttpStatusCode, ByRef exception As Exception) As Byte()
            Dim response As Net.HttpWebResponse = Nothing
            Try
                Try
                    response = CType(request.GetResponse(), Net.HttpWebResponse)
                Catch ex As Net.WebException When ex.Response IsNot Nothing
                    exception = ex
                    response = CType(ex.Response, Net.HttpWebResponse)
                End Try
                statusCode = response.StatusCode
                Using body = response.GetResponseStream(), buffer As New System.IO.MemoryStream
                    body.CopyTo(buffer)
                    Return buffer.ToArray
                End Using
            Catch ex As Exception
                If response Is Nothing Then statusCode = Net.HttpStatusCode.NotFound
                exception = ex
                Return Nothing
            Finally
                If response IsNot Nothing Then response.Close()
            End Try
        End Function

    End Module

End Namespace
