' STAND-IN for the pages poll.aspx, message.aspx and phonecall.aspx of the larger provisioning
' server, which Global.BeginRequest only routes to. Each answers plainly with "OK"; Poll also
' records the poll in terzbautoprov_poll_incoming, the table Global's clean-up job archives.
Imports MySqlConnector

Namespace Global_pages

    Public Class Poll
        Public Shared Sub ResponsePage()
            Dim request As HttpRequest = HttpContext.Current.Request
            HelpersObnorelPublic.SQL2.ExecuteCommand(
                String.Format("INSERT INTO {0} (PathAndQuery, RemoteAddress, CreatedDate) VALUES (@pathAndQuery, @remoteAddress, NOW())",
                              HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.terzbautoprov_poll_incoming)),
                New MySqlParameter("@pathAndQuery", request.Url.PathAndQuery),
                New MySqlParameter("@remoteAddress", If(request.UserHostAddress, "")))
            HelpersObnorelPublic.HTTP.ResponseString("OK")
        End Sub
    End Class

    Public Class Message
        Public Shared Sub ResponsePage()
            HelpersObnorelPublic.HTTP.ResponseString("OK")
        End Sub
    End Class

    Public Class PhoneCall
        Public Shared Sub ResponsePage()
            HelpersObnorelPublic.HTTP.ResponseString("OK")
        End Sub
    End Class

End Namespace
