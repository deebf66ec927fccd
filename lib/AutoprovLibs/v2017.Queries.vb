Imports MySqlConnector
Imports AutoprovConsts

Namespace AutoprovLibs.v2017.Queries

    Public Class PhoneLicensing

        ''' <summary>
        ''' Sets the phone entry phoneIdGUID of the key active under licID; without a GUID the key's
        ''' entry for licID is used, or a new one is added. setInitiated dates the entry anew
        ''' (CreatedDate = now). False when the key or the entry is not found or the write fails.
        ''' </summary>
        Public Shared Function RegisterPhone(phoneIdGUID As String, licenseKey As String, licID As String, setInitiated As Boolean) As Boolean
            If String.IsNullOrEmpty(licenseKey) OrElse String.IsNullOrEmpty(licID) Then Return False
            Dim codes As String = HelpersAutoprov.DB.GetTableName(dbTables.ninja_keys_license_codes)
            Dim phones As String = HelpersAutoprov.DB.GetTableName(dbTables.ninja_keys_license_codes_phoneids)

            If String.IsNullOrEmpty(phoneIdGUID) Then
                phoneIdGUID = CStr(HelpersObnorelPublic.SQL2.ExecuteScalar(String.Format("SELECT GUID FROM `{0}` WHERE LicenseKey=@key AND PhoneId=@licid LIMIT 1", phones),
                                                                             New MySqlParameter("@key", licenseKey), New MySqlParameter("@licid", licID)))
            End If

            If String.IsNullOrEmpty(phoneIdGUID) Then
                If CInt(HelpersObnorelPublic.SQL2.ExecuteScalar(String.Format("SELECT COUNT(*) FROM `{0}` WHERE LicenseKey=@key", codes), New MySqlParameter("@key", licenseKey))) = 0 Then Return False
                Return HelpersObnorelPublic.SQL2.ExecuteCommand(String.Format("INSERT INTO `{0}` (GUID, LicenseKey, PhoneId, PhoneStatus) VALUES (@guid, @key, @licid, @status)", phones),
                                                                New MySqlParameter("@guid", Guid.NewGuid.ToString), New MySqlParameter("@key", licenseKey),
                                                                New MySqlParameter("@licid", licID), New MySqlParameter("@status", CInt(dbPhoneState.Active)))
            End If

            If CInt(HelpersObnorelPublic.SQL2.ExecuteScalar(String.Format("SELECT COUNT(*) FROM `{0}` WHERE GUID=@guid AND LicenseKey=@key", phones),
                                                             New MySqlParameter("@guid", phoneIdGUID), New MySqlParameter("@key", licenseKey))) = 0 Then Return False
            Return HelpersObnorelPublic.SQL2.ExecuteCommand(String.Format("UPDATE `{0}` SET PhoneId=@licid, PhoneStatus=@status{1} WHERE GUID=@guid", phones, If(setInitiated, ", CreatedDate=NOW()", "")),
                                                            New MySqlParameter("@licid", licID), New MySqlParameter("@status", CInt(dbPhoneState.Active)),
                                                            New MySqlParameter("@guid", phoneIdGUID))
        End Function

        ''' <summary>
        ''' Back to the factory state: every phone entry of the scheme's key is removed. The answer
        ''' carries an empty key; TaskDone tells whether the removal ran.
        ''' </summary>
        Public Shared Function ResetLicense(lic As AutoprovLibs.ServerLicense.Lic, schemeGUID As String, licenseKey As String) As AutoprovSharedLibs.Licenser.RequestLicense
            Dim sql As String = String.Format("DELETE p FROM `{0}` p JOIN `{1}` c ON c.LicenseKey=p.LicenseKey WHERE c.LicenseKey=@key AND c.SchemeGUID=@scheme",
                                              HelpersAutoprov.DB.GetTableName(dbTables.ninja_keys_license_codes_phoneids),
                                              HelpersAutoprov.DB.GetTableName(dbTables.ninja_keys_license_codes))
            Return New AutoprovSharedLibs.Licenser.RequestLicense With {
                .LicenseKey = "",
                .TaskDone = HelpersObnorelPublic.SQL2.ExecuteCommand(sql, New MySqlParameter("@key", If(licenseKey, "")), New MySqlParameter("@scheme", If(schemeGUID, "")))
            }
        End Function

    End Class

End Namespace
