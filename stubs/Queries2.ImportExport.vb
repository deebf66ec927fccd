' STAND-IN for the whole-database dump and import (Global's daily backup and the import from a
' primary server). It exports nothing, imports nothing and only logs the backup summary.
Namespace Queries2

    Public Class ImportExport

        ''' <summary>Stand-in: an empty dump.</summary>
        Public Shared Function ExportData(withSchemes As Boolean, withLicenses As Boolean, withPhones As Boolean, compress As Boolean) As Byte()
            Return New Byte() {}
        End Function

        ''' <summary>Stand-in: imports nothing and returns False.</summary>
        Public Shared Function ImportData(data As Byte(), overwrite As Boolean, ByRef updatedRows As Integer, ByRef insertedRows As Integer, ByRef failedRows As Integer) As Boolean
            updatedRows = 0
            insertedRows = 0
            failedRows = 0
            Return False
        End Function

        ''' <summary>Stand-in: writes the summary to the log.</summary>
        Public Shared Sub SaveAutoBackup(length As Integer, updatedRows As Integer, insertedRows As Integer, failedRows As Integer)
            HelpersAutoprov.Log.WriteLog("ImportExport.SaveAutoBackup", String.Format("{0} bytes, {1} updated, {2} inserted, {3} failed", length, updatedRows, insertedRows, failedRows))
        End Sub

    End Class

End Namespace
