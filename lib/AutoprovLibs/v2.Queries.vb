Imports MySqlConnector

Namespace AutoprovLibs.v2.Queries

    Public Class Licensing

        ''' <summary>
        ''' The hosts allowed to use the shop API for the scheme, one entry per row; the IPs column
        ''' lists addresses or host names separated by ";" or ",". reload is accepted for the
        ''' callers; the table is always read.
        ''' </summary>
        Public Shared Function Get_API_IP_Restrictions(reload As Boolean, schemeGUID As String) As List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_API_IP_restrictions)
            Dim result As New List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_API_IP_restrictions)
            Dim sql As String = String.Format("SELECT SchemeGUID, IPs FROM `{0}` WHERE SchemeGUID=@scheme",
                                              HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_API_IP_restrictions))
            For Each row As DataRow In HelpersObnorelPublic.SQL2.GetDataTable(sql, New MySqlParameter("@scheme", If(schemeGUID, ""))).Rows
                Dim restriction As New AutoprovLibs.v2.Structures.DB.ninja_keys_license_API_IP_restrictions With {.SchemeGUID = CStr(row("SchemeGUID"))}
                If Not IsDBNull(row("IPs")) Then
                    For Each ip As String In CStr(row("IPs")).Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                        If ip.Trim > "" Then restriction.IPs.Add(ip.Trim)
                    Next
                End If
                result.Add(restriction)
            Next
            Return result
        End Function

    End Class

End Namespace
