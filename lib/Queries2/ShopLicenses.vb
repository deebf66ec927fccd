Imports MySqlConnector

Namespace Queries2

    ''' <summary>
    ''' The shop API's actions when this server issues the keys itself (Licensing.UseInternRequest).
    ''' The keys are found by scheme and key.
    ''' </summary>
    Public Class ShopLicenses

        Private Shared Function CodesTable() As String
            Return HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
        End Function

        Private Shared Function KeyParams(schemeGUID As String, licenseKey As String) As List(Of MySqlParameter)
            Return New List(Of MySqlParameter) From {New MySqlParameter("@schemeGUID", If(schemeGUID, "")), New MySqlParameter("@licenseKey", If(licenseKey, ""))}
        End Function

        ''' <summary>
        ''' A new key for quantity phones, made with the server's salt key and stored; a test request
        ''' gets a key but stores nothing. TaskDone tells whether it was stored.
        ''' </summary>
        Public Shared Function RequestLicense(internRequest As Boolean, customerGUID As String, schemeGUID As String, saltKey As String, brandID As Integer,
                                              invoiceNumber As String, customerNumber As String, quantity As Integer, factor As Integer,
                                              firstname As String, lastname As String, company As String, isJuggler As Boolean, isTrialKey As Boolean, isTest As Boolean) As AutoprovSharedLibs.Licenser.RequestLicense
            Dim now_ As Date = Now
            Dim keys As New AutoprovLibs.v1.KeysLicense(7, saltKey, CodesTable(),
                                                        HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids),
                                                        HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params))
            Dim result As New AutoprovSharedLibs.Licenser.RequestLicense With {.LicenseKey = keys.GenerateLicenseKey(isJuggler, now_, isTrialKey)}
            If Not isTest Then
                result.TaskDone = NinjaLicensing.SaveLicense(internRequest, customerGUID, "", "", "", invoiceNumber, customerNumber, schemeGUID, brandID, now_,
                                                             result.LicenseKey, quantity, factor, isTrialKey, now_, New Date(1899, 12, 31), firstname, lastname, company)
            End If
            Return result
        End Function

        ''' <summary>True when a key was already requested for this scheme, customer and invoice (deleted ones count).</summary>
        Public Shared Function HasRequest(schemeGUID As String, customerNumber As String, invoiceNumber As String) As Boolean
            Return CInt(HelpersObnorelPublic.SQL2.ExecuteScalar(String.Format("SELECT COUNT(*) FROM {0} WHERE SchemeGUID = @schemeGUID AND CustomerNumber = @customerNumber AND InvoiceNumber = @invoiceNumber", CodesTable()),
                                                                 New MySqlParameter("@schemeGUID", If(schemeGUID, "")),
                                                                 New MySqlParameter("@customerNumber", If(customerNumber, "")),
                                                                 New MySqlParameter("@invoiceNumber", If(invoiceNumber, "")))) > 0
        End Function

        ''' <summary>
        ''' Confirms the scheme's undeleted key (TaskDone). licenseRequest raises the counter itself with
        ''' NinjaLicensing.UpdateLicense on both paths, so it is not raised here a second time.
        ''' </summary>
        Public Shared Function UpdateLicense(internRequest As Boolean, customerGUID As String, schemeGUID As String, customerNumber As String, invoiceNumber As String, licenseKey As String, quantity As Integer) As AutoprovSharedLibs.Licenser.RequestLicense
            Dim sql As String = String.Format("SELECT COUNT(*) FROM {0} WHERE SchemeGUID = @schemeGUID AND LicenseKey = @licenseKey AND Deleted = 0", CodesTable())
            Return New AutoprovSharedLibs.Licenser.RequestLicense With {.LicenseKey = licenseKey, .TaskDone = CInt(HelpersObnorelPublic.SQL2.ExecuteScalar(sql, KeyParams(schemeGUID, licenseKey).ToArray)) > 0}
        End Function

        ''' <summary>Marks the key as deleted.</summary>
        Public Shared Function RemoveLicense(internRequest As Boolean, customerGUID As String, schemeGUID As String, customerNumber As String, invoiceNumber As String, licenseKey As String) As AutoprovSharedLibs.Licenser.RequestLicense
            Return Update("Deleted = 1", licenseKey, KeyParams(schemeGUID, licenseKey))
        End Function

        ''' <summary>Sets the day the key ends; BG_TASK_RemoveTerminatedLicenses deletes it from then on.</summary>
        Public Shared Function TerminateLicense(internRequest As Boolean, customerGUID As String, schemeGUID As String, licenseKey As String, dateOfTermination As Date) As AutoprovSharedLibs.Licenser.RequestLicense
            Dim params = KeyParams(schemeGUID, licenseKey)
            params.Add(New MySqlParameter("@dateOfTermination", dateOfTermination))
            Dim result = Update("DateOfTermination = @dateOfTermination", licenseKey, params)
            result.DateOfTermination = dateOfTermination
            Return result
        End Function

        ''' <summary>Takes back the key's termination (DateOfTermination back to 1899-12-31).</summary>
        Public Shared Function CancelTermination(internRequest As Boolean, customerGUID As String, schemeGUID As String, licenseKey As String) As AutoprovSharedLibs.Licenser.RequestLicense
            Dim result = Update("DateOfTermination = '1899-12-31'", licenseKey, KeyParams(schemeGUID, licenseKey))
            result.DateOfCancelTermination = Now
            Return result
        End Function

        ''' <summary>Background task: deletes the keys whose termination day has come.</summary>
        Public Shared Sub BG_TASK_RemoveTerminatedLicenses()
            HelpersObnorelPublic.SQL2.ExecuteCommand(String.Format("UPDATE {0} SET Deleted = 1 WHERE Deleted = 0 AND DateOfTermination > '1899-12-31' AND DateOfTermination <= NOW()", CodesTable()))
        End Sub

        ''' <summary>Updates the scheme's undeleted key; TaskDone when the statement ran.</summary>
        Private Shared Function Update(assignments As String, licenseKey As String, params As List(Of MySqlParameter)) As AutoprovSharedLibs.Licenser.RequestLicense
            Dim sql As String = String.Format("UPDATE {0} SET {1} WHERE SchemeGUID = @schemeGUID AND LicenseKey = @licenseKey AND Deleted = 0", CodesTable(), assignments)
            Return New AutoprovSharedLibs.Licenser.RequestLicense With {.LicenseKey = licenseKey, .TaskDone = HelpersObnorelPublic.SQL2.ExecuteCommand(sql, params.ToArray)}
        End Function

    End Class

End Namespace
