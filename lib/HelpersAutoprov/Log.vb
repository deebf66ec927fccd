Namespace HelpersAutoprov

    ''' <summary>Log files under App_Data/logs of the site, one per kind and day; a line per entry.</summary>
    Public Class Log

        Private Shared ReadOnly WriteLock As New Object

        ''' <summary>Logs the exception (message and inner messages) in the global log.</summary>
        Public Shared Sub [Global](ex As Exception, source As String)
            Write("global", source, Notifications.ExceptionToString(ex, " | "))
        End Sub

        Public Shared Sub WriteLog(source As String, message As String)
            Write("autoprov", source, message)
        End Sub

        ''' <summary>Logs the exception of a license handler.</summary>
        Public Shared Sub LicenseSDK(ex As Exception)
            Write("licensesdk", "", Notifications.ExceptionToString(ex, " | "))
        End Sub

        Public Shared Sub LicenseSDK(message As String)
            Write("licensesdk", "", message)
        End Sub

        Public Shared Sub Licensing(message As String, source As String)
            Write("licensing", source, message)
        End Sub

        ''' <summary>Logs the answer of the shop API (licenseRequest.aspx).</summary>
        Public Shared Sub LicenseRequestInternal(xmlDoc As System.Xml.XmlDocument)
            Write("licenserequest", "", xmlDoc.OuterXml)
        End Sub

        Private Shared Sub Write(kind As String, source As String, message As String)
            Try
                Dim folder As String = System.IO.Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data", "logs")
                Dim file As String = System.IO.Path.Combine(folder, String.Format("{0}_{1:yyyyMMdd}.log", kind, Now))
                Dim line As String = String.Format("{0:yyyy-MM-dd HH:mm:ss} [{1}] {2}{3}", Now, source, message, Environment.NewLine)
                SyncLock WriteLock
                    System.IO.Directory.CreateDirectory(folder)
                    System.IO.File.AppendAllText(file, line)
                End SyncLock
            Catch
                ' A log that cannot be written does not stop the request.
            End Try
        End Sub

    End Class

End Namespace
