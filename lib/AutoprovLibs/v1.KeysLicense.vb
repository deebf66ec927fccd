Imports System.Security.Cryptography
Imports MySqlConnector
Imports AutoprovConsts
Imports HelpersAutoprov.Enums

Namespace AutoprovLibs.v1

    ''' <summary>
    ''' Licence keys: generation, and (Autoprovisioning) reading keys and registering phones on them
    ''' in ninja_keys_license_codes and its phoneids and params tables (linked by LicenseKey).
    ''' </summary>
    Public Class KeysLicense

        Private ReadOnly pSecret As String

        ''' <summary>The trial days and table names are the callers' context; only the secret is used.</summary>
        Public Sub New(trialDays As Integer, secret As String, table1 As String, table2 As String, table3 As String)
            pSecret = secret
        End Sub

        ''' <summary>
        ''' A new 20-character key (letters and digits without 0, 1, I, O) not yet in the codes table,
        ''' from an HMAC (keyed by the secret) of a random GUID, the date and the key kind.
        ''' </summary>
        Public Function GenerateLicenseKey(isJuggler As Boolean, keyDate As DateTime, isTrialKey As Boolean) As String
            Const alphabet As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
            Dim table As String = HelpersAutoprov.DB.GetTableName(dbTables.ninja_keys_license_codes)
            Using hmac As New HMACSHA256(System.Text.Encoding.UTF8.GetBytes(If(pSecret, "")))
                Do
                    Dim seed As String = String.Format("{0}|{1:o}|{2}|{3}", Guid.NewGuid.ToString("N"), keyDate, isJuggler, isTrialKey)
                    Dim hash As Byte() = hmac.ComputeHash(System.Text.Encoding.UTF8.GetBytes(seed))
                    Dim key As New System.Text.StringBuilder
                    For i As Integer = 0 To 19
                        key.Append(alphabet(hash(i) Mod alphabet.Length))
                    Next
                    Dim count = HelpersObnorelPublic.SQL2.ExecuteScalar(String.Format("SELECT COUNT(*) FROM `{0}` WHERE LicenseKey=@key", table),
                                                                          New MySqlParameter("@key", key.ToString))
                    If CInt(count) = 0 Then Return key.ToString
                Loop
            End Using
        End Function

        Public Class Autoprovisioning

            ''' <summary>A licence key with its phones and its licence-file parameters.</summary>
            Public Class JugglerKey
                Inherits AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes

                Public Property PhoneIDs As New List(Of JugglerKeyPhoneID)
                Public Property Params As New List(Of HelpersAutoprov.PhoneParams.AprParam)

                Public Class JugglerKeyPhoneID
                    Public Property GUID As String = ""
                    Public Property PhoneId As String = ""
                    ''' <summary>Active (0) while the phone holds a seat on the key.</summary>
                    Public Property PhoneStatus As dbPhoneState
                End Class
            End Class

            Private Shared Function CodesTable() As String
                Return HelpersAutoprov.DB.GetTableName(dbTables.ninja_keys_license_codes)
            End Function

            Private Shared Function PhonesTable() As String
                Return HelpersAutoprov.DB.GetTableName(dbTables.ninja_keys_license_codes_phoneids)
            End Function

            ''' <summary>The key's row and lists from the rows of the codes table (columns named as the properties).</summary>
            Friend Shared Function ReadKeys(sql As String, ParamArray parameters As MySqlParameter()) As List(Of JugglerKey)
                Dim keys As New List(Of JugglerKey)
                For Each row As DataRow In HelpersObnorelPublic.SQL2.GetDataTable(sql, parameters).Rows
                    Dim key As New JugglerKey
                    FillFromRow(key, row)
                    For Each phoneRow As DataRow In HelpersObnorelPublic.SQL2.GetDataTable(
                            String.Format("SELECT GUID, PhoneId, PhoneStatus FROM `{0}` WHERE LicenseKey=@key ORDER BY CreatedDate", PhonesTable()),
                            New MySqlParameter("@key", key.LicenseKey)).Rows
                        Dim phone As New JugglerKey.JugglerKeyPhoneID
                        FillFromRow(phone, phoneRow)
                        key.PhoneIDs.Add(phone)
                    Next
                    For Each paramRow As DataRow In HelpersObnorelPublic.SQL2.GetDataTable(
                            String.Format("SELECT Name, Value FROM `{0}` WHERE LicenseKey=@key ORDER BY ID", HelpersAutoprov.DB.GetTableName(dbTables.ninja_keys_license_codes_params)),
                            New MySqlParameter("@key", key.LicenseKey)).Rows
                        key.Params.Add(New HelpersAutoprov.PhoneParams.AprParam(CStr(paramRow("Name")), If(IsDBNull(paramRow("Value")), "", CStr(paramRow("Value")))))
                    Next
                    keys.Add(key)
                Next
                Return keys
            End Function

            ''' <summary>Sets each property that has a non-null column of the same name.</summary>
            Friend Shared Sub FillFromRow(target As Object, row As DataRow)
                For Each prop In target.GetType.GetProperties
                    If prop.CanWrite AndAlso row.Table.Columns.Contains(prop.Name) AndAlso Not IsDBNull(row(prop.Name)) Then
                        Dim type As Type = prop.PropertyType
                        prop.SetValue(target, If(type.IsEnum, [Enum].ToObject(type, row(prop.Name)), Convert.ChangeType(row(prop.Name), type)))
                    End If
                Next
            End Sub

            ''' <summary>
            ''' The phone entry of the key for this phone: same ID, else same left part (the device),
            ''' else the previous ID. Nothing when none.
            ''' </summary>
            Private Shared Function FindPhone(key As JugglerKey, licID As String, licID_Left As String, previousLicID As String) As JugglerKey.JugglerKeyPhoneID
                Dim phone = key.PhoneIDs.Find(Function(x) x.PhoneId = licID)
                If phone Is Nothing AndAlso Not String.IsNullOrEmpty(licID_Left) Then
                    phone = key.PhoneIDs.Find(Function(x)
                                                  Dim id As String = x.PhoneId, left As String = Nothing
                                                  HelpersAutoprov.LICID.ParseLICID(id, left)
                                                  Return left = licID_Left
                                              End Function)
                End If
                If phone Is Nothing AndAlso Not String.IsNullOrEmpty(previousLicID) Then phone = key.PhoneIDs.Find(Function(x) x.PhoneId = previousLicID)
                Return phone
            End Function

            ''' <summary>The key with its phones; an empty JugglerKey (LicenseKey "") when it is not in the database.</summary>
            Public Function GetJugglerKey(licenseKey As String, licID As String, licID_Left As String, previousLicID As String) As JugglerKey
                Return GetJugglerKey(licenseKey, "", "", licID, licID_Left, previousLicID)
            End Function

            ''' <summary>
            ''' As above; the key must belong to the customer when one is given. The scheme only chooses
            ''' among rows of the key (its own row first): whether a key of another scheme fits is for
            ''' the caller to judge (GenerateKeyAPR: parent scheme, brand numbers).
            ''' </summary>
            Public Function GetJugglerKey(licenseKey As String, schemeGUID As String, customerNumber As String, licID As String, licID_Left As String, previousLicID As String) As JugglerKey
                licenseKey = JugglerLicenser.GetClearCode(licenseKey)
                If licenseKey = "" Then Return New JugglerKey
                Dim sql As New System.Text.StringBuilder(String.Format("SELECT * FROM `{0}` WHERE LicenseKey=@key", CodesTable()))
                If customerNumber > "" Then sql.Append(" AND CustomerNumber=@cunr")
                sql.Append(" ORDER BY SchemeGUID=@scheme DESC, Deleted, CreatedDate DESC LIMIT 1")
                Dim keys = ReadKeys(sql.ToString, New MySqlParameter("@key", licenseKey), New MySqlParameter("@scheme", If(schemeGUID, "")), New MySqlParameter("@cunr", If(customerNumber, "")))
                Return If(keys.Count = 0, New JugglerKey, keys(0))
            End Function

            ''' <summary>
            ''' The scheme's keys that may serve this phone: the given key, the customer's keys, and the
            ''' keys this phone (or its previous ID) is listed on; newest licence date first.
            ''' </summary>
            Public Function GetPossibleLicenseKeys(schemeGUID As String, licID As String, previousLicID As String, licenseKey As String, customerNumber As String, lic As AutoprovLibs.ServerLicense.Lic) As List(Of JugglerKey)
                Dim sql As String = String.Format(
                    "SELECT * FROM `{0}` WHERE SchemeGUID=@scheme AND (LicenseKey=@key OR (@cunr<>'' AND CustomerNumber=@cunr)" &
                    " OR LicenseKey IN (SELECT LicenseKey FROM `{1}` WHERE PhoneId<>'' AND PhoneId IN (@licid, @prev)))" &
                    " ORDER BY LicenseDate DESC", CodesTable(), PhonesTable())
                Return ReadKeys(sql, New MySqlParameter("@scheme", If(schemeGUID, "")), New MySqlParameter("@key", JugglerLicenser.GetClearCode(licenseKey)),
                                New MySqlParameter("@cunr", If(customerNumber, "")), New MySqlParameter("@licid", If(licID, "")), New MySqlParameter("@prev", If(previousLicID, "")))
            End Function

            ''' <summary>
            ''' Registers the phone on the key: the phone's entry (see FindPhone: a changed ID takes
            ''' over its device's seat) is set active with this ID, else a new entry is added.
            ''' </summary>
            Public Function RegPhone(key As JugglerKey, licID As String, licID_Left As String, previousLicID As String) As Boolean
                Dim phone = FindPhone(key, licID, licID_Left, previousLicID)
                Return RegPhone(If(phone Is Nothing, "", phone.GUID), key.LicenseKey, licID, False)
            End Function

            ''' <summary>See v2017.Queries.PhoneLicensing.RegisterPhone.</summary>
            Public Function RegPhone(phoneIdGUID As String, licenseKey As String, licID As String, setInitiated As Boolean) As Boolean
                Return AutoprovLibs.v2017.Queries.PhoneLicensing.RegisterPhone(phoneIdGUID, licenseKey, licID, setInitiated)
            End Function

            ''' <summary>Frees the seat of this phone ID on the key.</summary>
            Public Function UnregisterPhone(key As JugglerKey, licID As String) As ResponseStatus
                If String.IsNullOrEmpty(key.LicenseKey) OrElse String.IsNullOrEmpty(licID) Then Return ResponseStatus.DB_CALL_values_empty
                Return Unregister(key.PhoneIDs.Find(Function(x) x.PhoneId = licID))
            End Function

            ''' <summary>Frees the seat of this phone (matched as in FindPhone) on the key.</summary>
            Public Function UnregisterPhone(licenseKey As String, licID As String, licID_Left As String, previousLicID As String) As ResponseStatus
                If String.IsNullOrEmpty(licenseKey) OrElse String.IsNullOrEmpty(licID) Then Return ResponseStatus.DB_CALL_values_empty
                Dim key = GetJugglerKey(licenseKey, licID, licID_Left, previousLicID)
                Return Unregister(FindPhone(key, licID, licID_Left, previousLicID))
            End Function

            Private Function Unregister(phone As JugglerKey.JugglerKeyPhoneID) As ResponseStatus
                If phone Is Nothing Then Return ResponseStatus.DB_CALL_Phone_license_combination_not_found
                If HelpersObnorelPublic.SQL2.ExecuteCommand(String.Format("UPDATE `{0}` SET PhoneStatus=@status WHERE GUID=@guid", PhonesTable()),
                                                            New MySqlParameter("@status", CInt(dbPhoneState.Unregistered)), New MySqlParameter("@guid", phone.GUID)) Then
                    Return ResponseStatus.eCLIENTSOFTPHONE_DEREG_OK
                End If
                Return ResponseStatus.DB_CALL_Phone_license_combination_not_found
            End Function

            ''' <summary>
            ''' Whether the phone may be registered on the key (nothing is written). PHONE_LICENSE_INFO:
            ''' already active under this ID; PHONE_AUTOUPDATE_INFO: active under its device's or previous
            ''' ID; PHONE_REGISTERED_SUCCESS: a seat is free (or the count check is off); else the error.
            ''' </summary>
            Public Function CheckRegisterPhone(customerNumber As String, licenseKey As String, licID As String, licID_Left As String, previousLicID As String, disableMultiLicensesPerPhone As Boolean) As ResponseStatus
                If String.IsNullOrEmpty(licenseKey) OrElse String.IsNullOrEmpty(licID) Then Return ResponseStatus.DB_CALL_values_empty
                Dim key = GetJugglerKey(licenseKey, licID, licID_Left, previousLicID)
                If key.LicenseKey = "" Then Return ResponseStatus.PHONE_NOT_REGOSTIRED_ERROR_INVALID_LICENSEKEY
                If customerNumber > "" AndAlso Not String.Equals(customerNumber, key.CustomerNumber, StringComparison.OrdinalIgnoreCase) Then Return ResponseStatus.DB_PHONE_customer_not_matching
                If key.Deleted Then Return ResponseStatus.NINJA_VALIDATION_LICENCE_SWITCHED_OFF
                If Not key.IsActive Then Return ResponseStatus.NINJA_VALIDATION_License_is_not_active
                If key.ValidUntil.Year > 1899 AndAlso key.ValidUntil < Now Then Return ResponseStatus.NINJA_VALIDATION_LICENCE_EXPIRED
                If key.LicenseCounter <= 0 Then Return ResponseStatus.NINJA_VALIDATION_LICENCE_COUNTER_ZERO

                Dim phone = FindPhone(key, licID, licID_Left, previousLicID)
                If phone IsNot Nothing AndAlso phone.PhoneStatus = dbPhoneState.Active Then
                    Return If(phone.PhoneId = licID, ResponseStatus.PHONE_LICENSE_INFO, ResponseStatus.PHONE_AUTOUPDATE_INFO)
                End If
                If Not disableMultiLicensesPerPhone AndAlso key.PhoneIDs.FindAll(Function(x) x.PhoneStatus = dbPhoneState.Active).Count >= key.LicenseCounter Then
                    Return ResponseStatus.NINJA_VALIDATION_MAXPHONES_REACHED
                End If
                Return ResponseStatus.PHONE_REGISTERED_SUCCESS
            End Function

        End Class

    End Class

End Namespace
