Namespace HelpersAutoprov

    Public Class Notifications

        ''' <summary>Sender, and receiver when the caller names none.</summary>
        Private Const MailAddress As String = "autoprov@localhost"

        ''' <summary>
        ''' Sends an HTML mail through System.Net.Mail into the pickup folder App_Data/mail of the site,
        ''' where a mail server (or a person) collects it. Without receivers it goes to autoprov@localhost.
        ''' attachments are file paths and may be Nothing.
        ''' </summary>
        Public Shared Sub SendMail(subject As String, body As String, receivers As List(Of HelpersObnorelPublic.EMail.EmailReceiver), attachments As List(Of String))
            Dim folder As String = System.IO.Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data", "mail")
            System.IO.Directory.CreateDirectory(folder)
            Using mail As New System.Net.Mail.MailMessage()
                mail.From = New System.Net.Mail.MailAddress(MailAddress)
                mail.Subject = subject
                mail.Body = body
                mail.IsBodyHtml = True
                If receivers Is Nothing OrElse receivers.Count = 0 Then
                    mail.To.Add(MailAddress)
                Else
                    For Each receiver In receivers
                        Dim address As New System.Net.Mail.MailAddress(receiver.Address, receiver.DisplayName)
                        If receiver.ReceiverType = HelpersObnorelPublic.EMail.EmailReceiverType.maiCc Then mail.CC.Add(address) Else mail.To.Add(address)
                    Next
                End If
                If attachments IsNot Nothing Then
                    For Each file As String In attachments
                        mail.Attachments.Add(New System.Net.Mail.Attachment(file))
                    Next
                End If
                Using client As New System.Net.Mail.SmtpClient()
                    client.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory
                    client.PickupDirectoryLocation = folder
                    client.Send(mail)
                End Using
            End Using
        End Sub

        ''' <summary>The messages of the exception and its inner exceptions, then the stack trace, joined with lineBreak.</summary>
        Public Shared Function ExceptionToString(ex As Exception, lineBreak As String) As String
            Dim parts As New List(Of String)
            Dim inner As Exception = ex
            Do While inner IsNot Nothing
                parts.Add(inner.Message)
                inner = inner.InnerException
            Loop
            If ex IsNot Nothing AndAlso ex.StackTrace IsNot Nothing Then parts.Add(ex.StackTrace)
            Return String.Join(lineBreak, parts)
        End Function

    End Class

End Namespace
