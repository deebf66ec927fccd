Namespace AutoprovConsts

    ''' <summary>
    ''' The database tables, for HelpersAutoprov.DB.GetTableName. The names in the second block are
    ''' other names the callers use for the same tables. Constants (not an Enum), so that a file
    ''' importing this class gets no Enum members such as Format.
    ''' </summary>
    Public Class dbTables
        Public Const ninja_keys As String = "ninja_keys"
        Public Const ninja_keys_license_codes As String = "ninja_keys_license_codes"
        Public Const ninja_keys_license_codes_phoneids As String = "ninja_keys_license_codes_phoneids"
        Public Const ninja_keys_license_codes_hardwareids As String = "ninja_keys_license_codes_hardwareids"
        Public Const ninja_keys_license_codes_params As String = "ninja_keys_license_codes_params"
        Public Const ninja_keys_license_log As String = "ninja_keys_license_log"
        Public Const ninja_keys_license_error_log As String = "ninja_keys_license_error_log"
        Public Const terzbautoprov_poll_incoming As String = "terzbautoprov_poll_incoming"
        Public Const terzbautoprov_poll_incoming_without_shoporder As String = "terzbautoprov_poll_incoming_without_shoporder"
        Public Const terzbautoprov_poll_log As String = "terzbautoprov_poll_log"
        Public Const terzbautoprov_agents As String = "terzbautoprov_agents"
        Public Const terzbautoprov_schemes As String = "terzbautoprov_schemes"
        Public Const terzbautoprov_schemes_params As String = "terzbautoprov_schemes_params"
        Public Const ninja_keys_license_API_IP_restrictions As String = "ninja_keys_license_API_IP_restrictions"

        Public Const tbl_ninja_keys As String = ninja_keys
        Public Const tbl_ninja_keys_license_codes As String = ninja_keys_license_codes
        Public Const tbl_ninja_keys_license_codes_phoneids As String = ninja_keys_license_codes_phoneids
        Public Const db_ninja_keys_license_codes As String = ninja_keys_license_codes
        Public Const db_ninja_keys_license_codes_phoneids As String = ninja_keys_license_codes_phoneids
        Public Const db_ninja_keys_license_codes_params As String = ninja_keys_license_codes_params
        ''' <summary>Trial and full keys are rows of the same table, told apart by IsTestKey.</summary>
        Public Const LicensingKeys_TRIAL As String = ninja_keys_license_codes
        Public Const LicensingKeys_REAL As String = ninja_keys_license_codes
        Public Const LicensingKeys_REAL_PhoneIDs As String = ninja_keys_license_codes_phoneids
    End Class

    ''' <summary>Values of the PhoneStatus column of ninja_keys_license_codes_phoneids.</summary>
    Public Enum dbPhoneState
        Active = 0
        Unregistered = 1
    End Enum

End Namespace
