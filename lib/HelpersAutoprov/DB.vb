Namespace HelpersAutoprov

    Public Class DB

        ''' <summary>The name of the table in the database; table is one of AutoprovConsts.dbTables.</summary>
        Public Shared Function GetTableName(table As String) As String
            Return table
        End Function

    End Class

End Namespace
