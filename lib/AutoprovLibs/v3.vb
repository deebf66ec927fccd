Namespace AutoprovLibs.v3

    ''' <summary>The schemes of this server with their software type, read from the schemes table.</summary>
    Public Class Calranex

        Public Property Schemes As New List(Of AutoprovLibs.v2.Structures.DB.Scheme)

        Public Sub New()
            Dim sql As String = String.Format("SELECT * FROM `{0}`", HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.terzbautoprov_schemes))
            For Each row As DataRow In HelpersObnorelPublic.SQL2.GetDataTable(sql).Rows
                Dim scheme As New AutoprovLibs.v2.Structures.DB.Scheme
                AutoprovLibs.v1.KeysLicense.Autoprovisioning.FillFromRow(scheme, row)
                Schemes.Add(scheme)
            Next
        End Sub

    End Class

End Namespace
