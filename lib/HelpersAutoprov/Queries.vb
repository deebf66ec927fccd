Imports MySqlConnector

Namespace HelpersAutoprov.Queries

    Public Class Licensing

        ''' <summary>
        ''' The join of keys and their phones, limited to the scheme and to phones with this licID,
        ''' its left part (see LICID) or the previousLicID.
        ''' </summary>
        Private Const PhoneKeysSQL As String =
            "FROM {0} c JOIN {1} p ON p.LicenseKey = c.LicenseKey" &
            " WHERE c.SchemeGUID = @schemeGUID" &
            " AND (p.PhoneId = @licID" &
            " OR (@licIDLeft <> '' AND SUBSTRING_INDEX(p.PhoneId, '-', 1) = @licIDLeft)" &
            " OR (@previousLicID <> '' AND p.PhoneId = @previousLicID))"

        Private Shared Function PhoneKeysParams(schemeGUID As String, licID As String, licID_Left As String, previousLicID As String) As MySqlParameter()
            Return {New MySqlParameter("@schemeGUID", If(schemeGUID, "")),
                    New MySqlParameter("@licID", If(licID, "")),
                    New MySqlParameter("@licIDLeft", If(licID_Left, "")),
                    New MySqlParameter("@previousLicID", If(previousLicID, ""))}
        End Function

        Private Shared Function PhoneKeysFrom() As String
            Return String.Format(PhoneKeysSQL,
                                 DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes),
                                 DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids))
        End Function

        ''' <summary>True when this phone has ever held a key of the scheme (deleted, expired or unregistered ones count too).</summary>
        Public Shared Function HasBrandLicense(schemeGUID As String, licID As String, licID_Left As String, previousLicID As String) As Boolean
            Dim count As Object = HelpersObnorelPublic.SQL2.ExecuteScalar("SELECT COUNT(*) " & PhoneKeysFrom(), PhoneKeysParams(schemeGUID, licID, licID_Left, previousLicID))
            Return CInt(count) > 0
        End Function

        ''' <summary>The newest undeleted key of the scheme that this phone is registered on; "" when there is none.</summary>
        Public Shared Function GetExistingLicenseKey(schemeGUID As String, licID As String, licID_Left As String, previousLicID As String) As String
            Dim key As Object = HelpersObnorelPublic.SQL2.ExecuteScalar("SELECT c.LicenseKey " & PhoneKeysFrom() & " AND c.Deleted = 0 ORDER BY c.CreatedDate DESC LIMIT 1", PhoneKeysParams(schemeGUID, licID, licID_Left, previousLicID))
            Return If(key Is Nothing, "", CStr(key))
        End Function

    End Class

    Public Class GlobalQueries

        ''' <summary>The GUID of the first agent; "" when there is none or the database cannot be read.</summary>
        Public Shared Function GetFirstAgentGUID() As String
            Try
                Dim guid As Object = HelpersObnorelPublic.SQL2.ExecuteScalar(String.Format("SELECT GUID FROM {0} ORDER BY CreatedDate LIMIT 1", DB.GetTableName(AutoprovConsts.dbTables.terzbautoprov_agents)))
                Return If(guid Is Nothing, "", CStr(guid))
            Catch ex As Exception
                Return ""
            End Try
        End Function

    End Class

End Namespace
