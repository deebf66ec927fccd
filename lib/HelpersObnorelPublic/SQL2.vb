Imports MySqlConnector

Namespace HelpersObnorelPublic

    ''' <summary>
    ''' MariaDB access. The connection used is the entry at Session("SessDbConnectionIndex") (0 when
    ''' there is no session or value) of the List(Of DB_Connection) in Application("AppDbConnections").
    ''' Outside a request the last list seen is used.
    ''' </summary>
    Public Module SQL2

        ''' <summary>One database connection setting (a section of App_Data/config.ini).</summary>
        Public Class DB_Connection
            Public Property Index As Integer
            Public Property ServerID As String = ""
            Public Property Server As String = ""
            Public Property Port As UInteger = 3306
            Public Property Database As String = ""
            Public Property User As String = ""
            Public Property Password As String = ""

            Public ReadOnly Property ConnectionString As String
                Get
                    Return New MySqlConnectionStringBuilder With {
                        .Server = Server, .Port = Port, .Database = Database, .UserID = User, .Password = Password
                    }.ConnectionString
                End Get
            End Property

            Public Sub New()
            End Sub

            Public Sub New(index As Integer, server As String, port As UInteger, database As String, user As String, password As String, serverID As String)
                Me.Index = index
                Me.Server = server
                Me.Port = port
                Me.Database = database
                Me.User = user
                Me.Password = password
                Me.ServerID = serverID
            End Sub
        End Class

        Private pLastConnections As List(Of DB_Connection)

        ''' <summary>
        ''' Reads an INI file with one [section] per connection and the keys server, port, database,
        ''' user, password, serverid. Index is the section's position (0 based).
        ''' </summary>
        Public Function ReadConfigIni(path As String) As List(Of DB_Connection)
            Dim result As New List(Of DB_Connection)
            Dim conn As DB_Connection = Nothing
            For Each rawLine As String In System.IO.File.ReadAllLines(path)
                Dim line As String = rawLine.Trim
                If line = "" OrElse line.StartsWith(";") OrElse line.StartsWith("#") Then Continue For
                If line.StartsWith("[") Then
                    conn = New DB_Connection With {.Index = result.Count}
                    result.Add(conn)
                    Continue For
                End If
                Dim pos As Integer = line.IndexOf("="c)
                If conn Is Nothing OrElse pos < 0 Then Continue For
                Dim value As String = line.Substring(pos + 1).Trim
                Select Case line.Substring(0, pos).Trim.ToLowerInvariant
                    Case "server" : conn.Server = value
                    Case "port" : conn.Port = UInteger.Parse(value)
                    Case "database" : conn.Database = value
                    Case "user" : conn.User = value
                    Case "password" : conn.Password = value
                    Case "serverid" : conn.ServerID = value
                End Select
            Next
            Return result
        End Function

        ''' <summary>The setting in use for the current request (see the module summary).</summary>
        Private Function GetDbConnectionSetting() As DB_Connection
            Dim context As HttpContext = HttpContext.Current
            Dim list As List(Of DB_Connection) = Nothing
            Dim index As Integer = 0
            If context IsNot Nothing Then
                list = TryCast(context.Application("AppDbConnections"), List(Of DB_Connection))
                If context.Session IsNot Nothing AndAlso context.Session("SessDbConnectionIndex") IsNot Nothing Then
                    index = CInt(context.Session("SessDbConnectionIndex"))
                End If
            End If
            If list IsNot Nothing Then pLastConnections = list Else list = pLastConnections
            If list Is Nothing OrElse index >= list.Count Then Throw New InvalidOperationException("No database connection is defined (App_Data/config.ini).")
            Return list(index)
        End Function

        ''' <summary>A new connection to the database in use, opened when asked.</summary>
        Public Function GetDbConnection(open As Boolean) As MySqlConnection
            Dim connection As New MySqlConnection(GetDbConnectionSetting().ConnectionString)
            If open Then connection.Open()
            Return connection
        End Function

        ''' <summary>True when a connection to the database in use can be opened.</summary>
        Public Function DbIsAccessible() As Boolean
            Try
                Using connection = GetDbConnection(True)
                    Return True
                End Using
            Catch
                Return False
            End Try
        End Function

        Private Function NewCommand(connection As MySqlConnection, sql As String, parameters As MySqlParameter()) As MySqlCommand
            Dim command As New MySqlCommand(sql, connection)
            If parameters IsNot Nothing Then command.Parameters.AddRange(parameters)
            Return command
        End Function

        ''' <summary>The rows of the query (values as parameters, e.g. New MySqlParameter("@id", id)).</summary>
        Public Function GetDataTable(sql As String, ParamArray parameters As MySqlParameter()) As DataTable
            Using connection = GetDbConnection(True), command = NewCommand(connection, sql, parameters), reader = command.ExecuteReader()
                Dim table As New DataTable
                table.Load(reader)
                Return table
            End Using
        End Function

        ''' <summary>The first column of the first row, Nothing when there is no row.</summary>
        Public Function ExecuteScalar(sql As String, ParamArray parameters As MySqlParameter()) As Object
            Using connection = GetDbConnection(True), command = NewCommand(connection, sql, parameters)
                Dim value As Object = command.ExecuteScalar()
                Return If(value Is DBNull.Value, Nothing, value)
            End Using
        End Function

        ''' <summary>Runs the statement(s); False when it fails.</summary>
        Public Function ExecuteCommand(sql As String, ParamArray parameters As MySqlParameter()) As Boolean
            Try
                Using connection = GetDbConnection(True), command = NewCommand(connection, sql, parameters)
                    command.ExecuteNonQuery()
                End Using
                Return True
            Catch ex As Exception
                Trace.TraceError("SQL2.ExecuteCommand: {0}", ex.Message)
                Return False
            End Try
        End Function

        Public Function ExecuteCommand(sql As System.Text.StringBuilder) As Boolean
            Return ExecuteCommand(sql.ToString)
        End Function

        ''' <summary>The first column's values of all rows.</summary>
        Public Function GetArrayList(sql As String, ParamArray parameters As MySqlParameter()) As ArrayList
            Dim result As New ArrayList
            For Each row As DataRow In GetDataTable(sql, parameters).Rows
                result.Add(row(0))
            Next
            Return result
        End Function

        Public Function GetArrayList(sql As System.Text.StringBuilder) As ArrayList
            Return GetArrayList(sql.ToString)
        End Function

        ''' <summary>SELECT COUNT(*) FROM the table WHERE the condition.</summary>
        Public Function SELECT_COUNT_FROM_TABLE(table As String, where As String) As Integer
            Return CInt(ExecuteScalar(String.Format("SELECT COUNT(*) FROM {0} WHERE {1}", table, where)))
        End Function

    End Module

End Namespace
