Imports MySqlConnector

Namespace Queries2

    ''' <summary>Writes licence keys and the licence logs.</summary>
    Public Class NinjaLicensing

        ''' <summary>
        ''' Resolves the key table's name through HelpersAutoprov.DB.GetTableName on each call.
        ''' SaveLicense, RemoveNewGeneratedLicenseKey, UpdateLicense and RemoveLicense all build
        ''' their SQL around it, so those four pass the same dbTables entry. The two log writers
        ''' name their own tables inline.
        ''' </summary>
        Private Shared Function CodesTable() As String
            Return HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
        End Function

        ''' <summary>Inserts a new active key; True when it was stored. internRequest tells whether this server issued it.</summary>
        Public Shared Function SaveLicense(internRequest As Boolean, customerGUID As String, shopOrderGUID As String, shopOrderItemGUID As String, shopArticleGUID As String,
                                           invoiceNumber As String, customerNumber As String, schemeGUID As String, brandID As Integer, licenseDate As Date,
                                           licenseKey As String, licenseCounter As Integer, factor As Integer, isTestKey As Boolean, requestedOn As Date,
                                           validUntil As Date, firstname As String, lastname As String, company As String) As Boolean
            ' The table name is spliced in with String.Format because SQL identifiers cannot be
            ' parameters; every value goes through a parameter instead. @licenseCounter fills both
            ' LicenseCounter and LicenseCounterOrig, so a new key starts with the two equal.
            ' IsActive 1, Deleted 0 and CreatedDate NOW() are literals, so every stored key begins
            ' active and undeleted. Its creation time comes from the database clock, not from
            ' licenseDate or requestedOn.
            Dim sql As String = String.Format(
                "INSERT INTO {0} (GUID, CustomerGUID, ShopOrderGUID, ShopOrderItemGUID, ShopArticleGUID, InvoiceNumber, CustomerNumber, SchemeGUID, BrandID," &
                " LicenseDate, LicenseKey, LicenseCounter, LicenseCounterOrig, Factor, IsTestKey, RequestedOn, ValidUntil, Firstname, Lastname, Company," &
                " IsActive, Deleted, InternRequest, CreatedDate)" &
                " VALUES (@guid, @customerGUID, @shopOrderGUID, @shopOrderItemGUID, @shopArticleGUID, @invoiceNumber, @customerNumber, @schemeGUID, @brandID," &
                " @licenseDate, @licenseKey, @licenseCounter, @licenseCounter, @factor, @isTestKey, @requestedOn, @validUntil, @firstname, @lastname, @company," &
                " 1, 0, @internRequest, NOW())", CodesTable())
            ' Returns ExecuteCommand's Boolean as is. Guid.NewGuid with "N" gives 32 hex digits
            ' without hyphens for the row's GUID. Nullable text arguments fall back to "" through
            ' If(x, ""), so those columns get an empty string instead of NULL; licenseKey has no
            ' such fallback. Example: licenseCounter 5 gives LicenseCounter 5 and
            ' LicenseCounterOrig 5, since the one named parameter is bound at both places it
            ' appears.
            Return HelpersObnorelPublic.SQL2.ExecuteCommand(sql,
                New MySqlParameter("@guid", Guid.NewGuid.ToString("N")),
                New MySqlParameter("@customerGUID", If(customerGUID, "")),
                New MySqlParameter("@shopOrderGUID", If(shopOrderGUID, "")),
                New MySqlParameter("@shopOrderItemGUID", If(shopOrderItemGUID, "")),
                New MySqlParameter("@shopArticleGUID", If(shopArticleGUID, "")),
                New MySqlParameter("@invoiceNumber", If(invoiceNumber, "")),
                New MySqlParameter("@customerNumber", If(customerNumber, "")),
                New MySqlParameter("@schemeGUID", If(schemeGUID, "")),
                New MySqlParameter("@brandID", brandID),
                New MySqlParameter("@licenseDate", licenseDate),
                New MySqlParameter("@licenseKey", licenseKey),
                New MySqlParameter("@licenseCounter", licenseCounter),
                New MySqlParameter("@factor", factor),
                New MySqlParameter("@isTestKey", isTestKey),
                New MySqlParameter("@requestedOn", requestedOn),
                New MySqlParameter("@validUntil", validUntil),
                New MySqlParameter("@firstname", If(firstname, "")),
                New MySqlParameter("@lastname", If(lastname, "")),
                New MySqlParameter("@company", If(company, "")),
                New MySqlParameter("@internRequest", internRequest))
        End Function

        ''' <summary>Deletes a key that was stored but could not be handed out.</summary>
        Public Shared Sub RemoveNewGeneratedLicenseKey(licenseKey As String)
            ' A physical DELETE, unlike RemoveLicense's Deleted flag. It matches on LicenseKey
            ' alone, so rows with that key under any scheme are removed. The Boolean from
            ' ExecuteCommand is dropped, so the caller learns nothing of the outcome.
            HelpersObnorelPublic.SQL2.ExecuteCommand(String.Format("DELETE FROM {0} WHERE LicenseKey = @licenseKey", CodesTable()),
                                                     New MySqlParameter("@licenseKey", licenseKey))
        End Sub

        ''' <summary>Adds quantity to the key's licence counter (IncreaseLicense of the shop API).</summary>
        Public Shared Function UpdateLicense(licenseKey As String, quantity As Integer) As Boolean
            ' Both counters rise by the same quantity in one statement, so the gap between
            ' LicenseCounter and LicenseCounterOrig stays as it was. Example: 3 and 5 with
            ' quantity 2 become 5 and 7. A negative quantity lowers both by the same amount. Only
            ' LicenseKey is matched, with no scheme or Deleted condition, so rows already marked
            ' deleted are raised too.
            Return HelpersObnorelPublic.SQL2.ExecuteCommand(String.Format("UPDATE {0} SET LicenseCounter = LicenseCounter + @quantity, LicenseCounterOrig = LicenseCounterOrig + @quantity WHERE LicenseKey = @licenseKey", CodesTable()),
                                                            New MySqlParameter("@quantity", quantity),
                                                            New MySqlParameter("@licenseKey", licenseKey))
        End Function

        ''' <summary>Marks the scheme's key as deleted (DecreaseLicense of the shop API).</summary>
        Public Shared Function RemoveLicense(schemeGUID As String, licenseKey As String) As Boolean
            ' A soft delete: the row stays and only Deleted becomes 1. Both scheme and key must
            ' match. A Nothing scheme becomes "", so it can match only rows whose SchemeGUID is
            ' empty. The result is ExecuteCommand's Boolean.
            Return HelpersObnorelPublic.SQL2.ExecuteCommand(String.Format("UPDATE {0} SET Deleted = 1 WHERE SchemeGUID = @schemeGUID AND LicenseKey = @licenseKey", CodesTable()),
                                                            New MySqlParameter("@schemeGUID", If(schemeGUID, "")),
                                                            New MySqlParameter("@licenseKey", licenseKey))
        End Function

        ''' <summary>Logs a phone's registration on a key.</summary>
        Public Shared Sub AddLicenseLog(licenseKey As String, licID As String, softwareVersion As String, phoneStatus As HelpersAutoprov.Enums.PhoneStatus, regUnregReason As HelpersAutoprov.Enums.RegUnregReason, details As String)
            ' Adds one row per call to the licence log table. The two enums are stored as their
            ' integer values via CInt, so renumbering their members changes how existing rows
            ' read. Text arguments that are Nothing are written as "", and the statement's result
            ' is discarded.
            HelpersObnorelPublic.SQL2.ExecuteCommand(String.Format("INSERT INTO {0} (LicenseKey, PhoneId, SoftwareVersion, PhoneStatus, RegUnregReason, Details, CreatedDate) VALUES (@licenseKey, @phoneId, @softwareVersion, @phoneStatus, @reason, @details, NOW())",
                                                                   HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_log)),
                                                     New MySqlParameter("@licenseKey", If(licenseKey, "")),
                                                     New MySqlParameter("@phoneId", If(licID, "")),
                                                     New MySqlParameter("@softwareVersion", If(softwareVersion, "")),
                                                     New MySqlParameter("@phoneStatus", CInt(phoneStatus)),
                                                     New MySqlParameter("@reason", CInt(regUnregReason)),
                                                     New MySqlParameter("@details", If(details, "")))
        End Sub

        ''' <summary>Logs a licensing request that was refused.</summary>
        Public Shared Sub AddLicenseErrorLog(responseStatus As HelpersAutoprov.Enums.ResponseStatus, schemeGUID As String, customerNumber As String, licenseKey As String, licID As String, brandID As Integer)
            ' Same pattern as AddLicenseLog, on the error log table. responseStatus is stored as
            ' its integer value and brandID exactly as passed. Nothing is checked or returned.
            HelpersObnorelPublic.SQL2.ExecuteCommand(String.Format("INSERT INTO {0} (ResponseStatus, SchemeGUID, CustomerNumber, LicenseKey, PhoneId, BrandID, CreatedDate) VALUES (@status, @schemeGUID, @customerNumber, @licenseKey, @phoneId, @brandID, NOW())",
                                                                   HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_error_log)),
                                                     New MySqlParameter("@status", CInt(responseStatus)),
                                                     New MySqlParameter("@schemeGUID", If(schemeGUID, "")),
                                                     New MySqlParameter("@customerNumber", If(customerNumber, "")),
                                                     New MySqlParameter("@licenseKey", If(licenseKey, "")),
                                                     New MySqlParameter("@phoneId", If(licID, "")),
                                                     New MySqlParameter("@brandID", brandID))
        End Sub

    End Class

End Namespace
