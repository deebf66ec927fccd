' STAND-IN: the servers the server licence names (Licensing.RequestURL, MasterLicenseOnlineCheck.URL,
' primary, sibling and master-sync servers). The licence servers always refuse; the others answer pings.
Imports System.Net

''' <summary>
''' Listens on http://127.0.0.1:{port}/ (port from the first argument, default 8091):
''' /licensing.aspx refuses every licence request with "error;{code};{text}" (refuse_code and
''' refuse_text of the URL, else a fixed refusal), /masterlicensecheck.aspx answers 404, all else 200 "OK".
''' </summary>
Module StandInServer

    Private Const RemoteSaltSuffix As String = "REMOTE_SALT_KEY_PLACEHOLDER"

    Sub Main(args As String())
        Dim listener As New HttpListener
        listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", If(args.Length > 0, args(0), "8091")))
        listener.Start()
        Do
            Dim context = listener.GetContext()
            Try
                Answer(context)
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim path As String = context.Request.Url.AbsolutePath.ToLowerInvariant
        If path.EndsWith("/licensing.aspx") Then
            Dim query = context.Request.QueryString
            Dim key As String = query("sessionid") & RemoteSaltSuffix
            ' The request as licenseRequest sends it: the data set "Licensing", encrypted with the key.
            Dim body As New IO.MemoryStream
            context.Request.InputStream.CopyTo(body)
            Dim request As New DataSet
            request.ReadXml(New IO.MemoryStream(HelpersObnorelPublic.Data.Cipher(key).DecryptData(body.ToArray)))
            Console.WriteLine("licence request type {0} refused", request.Tables("Data").Rows(0)("RequestType"))

            Dim refusal As New AutoprovSharedLibs.Licenser.RequestLicense With {
                .LicenseKey = String.Format("error;{0};{1}", If(query("refuse_code"), "403"), If(query("refuse_text"), "License_request_refused"))}
            Dim stream As New IO.MemoryStream
            Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            formatter.Serialize(stream, refusal)
            Write(context, 200, HelpersObnorelPublic.Data.Cipher(key).EncryptData(stream.ToArray))
        ElseIf path.EndsWith("/masterlicensecheck.aspx") Then
            Write(context, 404, Text.Encoding.UTF8.GetBytes("Not found"))
        Else
            Write(context, 200, Text.Encoding.UTF8.GetBytes("OK"))
        End If
    End Sub

    Private Sub Write(context As HttpListenerContext, status As Integer, data As Byte())
        context.Response.StatusCode = status
        context.Response.ContentLength64 = data.Length
        context.Response.OutputStream.Write(data, 0, data.Length)
    End Sub

End Module
