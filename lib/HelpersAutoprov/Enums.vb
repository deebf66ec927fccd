Namespace HelpersAutoprov.Enums

    ''' <summary>
    ''' Result of a licensing action. 0 is no status. Everything below eSERVER_REG_OK is an error;
    ''' successes lie above 9000, as the license pages expect. The members with a number in their
    ''' name stand in AutoprovLibs.Breath.ResponseStatus too, with that number as value.
    ''' </summary>
    Public Enum ResponseStatus
        MODULE_LICENSING_DISABLED = 1001
        MODULE_ErrLicCreate = 1002
        INCOMING_SESSION_ID_EMPTY = 1101
        INCOMING_MISSING_parentWindow_EMPTY = 1102
        DECODED_MISSING_LicID_EMPTY = 1201
        DECODED_MISSING_SchemeGUID_EMPTY = 1202
        DECODED_SchemeBrandID_EMPTY = 1203
        DECODED_SCHEME_EXPIRED = 1204
        DB_CALL_values_empty = 2001
        DB_CALL_Phone_license_combination_not_found = 2002
        DB_CALL_SchemeGUID_is_not_existing = 2003
        DB_PHONE_customer_not_matching = 2004
        DB_SchemeBrandID_is_not_a_number = 2005
        DB_SchemeBrandID_is_less_than_ZERO = 2006
        DB_LicID_is_not_existing = 2007
        FILES_SchemeBrandID_is_not_contained_into_Scheme_INI = 2501
        FILES_Could_not_load_template = 2502
        NINJA_VALIDATION_License_is_not_active = 3011
        NINJA_VALIDATION_LICENCE_SWITCHED_OFF = 3021
        NINJA_VALIDATION_LICENCE_COUNTER_ZERO = 3031
        NINJA_VALIDATION_LICENCE_EXPIRED = 3041
        NINJA_VALIDATION_BADACCOUNT_IN_DB = 3051
        NINJA_VALIDATION_MAXPHONES_REACHED = 3061
        PHONE_NOT_REGOSTIRED_ERROR_INVALID_LICENSEKEY = 4001
        PHONE_NOT_REGOSTIRED_ERROR_INVALID_LICENSEKEY_SCEHME_MISMATCH = 4002
        PHONE_NOT_REGOSTIRED_ERROR_INVALID_LICENSEKEY_SCEHME_MISMATCH_BRAND_NUMBER = 4003
        PHONE_NOT_REGOSTIRED_ERROR_INVALID_BRAND_ID_FROM_SCHEME = 4004
        PHONE_NOT_REGOSTIRED_ERROR_NEGATIVE_BRAND_ID_FROM_SCHEME = 4005
        PHONE_NOT_REGOSTIRED_ERROR_CANT_GENERATE_APR = 4006

        eSERVER_REG_OK = 9001
        eSERVER_DEREG_OK = 9002
        eMOBILE_REG_OK = 9003
        eCLIENTSOFTPHONE_REG_OK = 9004
        eCLIENTSOFTPHONE_DEREG_OK = 9005
        PHONE_REGISTERED_SUCCESS = 9101
        PHONE_LICENSE_INFO = 9102
        PHONE_AUTOUPDATE_INFO = 9103
        RegistrationSuccess = 9201

        Error_72279_ActivationKeyInvalid = 72279
        Error_72281_SoftwareTypeAlreadyActivated = 72281
        Error_72307_CreateApiServiceLicenseCodeFailed = 72307
        Error_73031_ActivationKeyIsDeactivat = 73031
        Success_75001_DoStatusRegisteredSuccess = 75001
        Error_79501_NotRegistered = 79501
        Error_79666_DatabaseRowNotFound = 79666
    End Enum

    ''' <summary>
    ''' Request types of the shop API (licenseRequest.aspx). The names are lower case because the
    ''' request's type is lowered and compared with them; the values travel to the licensing server.
    ''' </summary>
    Public Enum ServiceRequestType
        norequesttypedefined = 0
        createlicense = 1
        increaselicense = 2
        decreaselicense = 3
        terminate = 4
        canceltermination = 5
        resetlicense = 6
    End Enum

    ''' <summary>Why a phone was registered, as written to the license log.</summary>
    Public Enum RegUnregReason
        Registration = 1
        Troubleshooting_Registration = 2
    End Enum

    ''' <summary>State of a phone on a license key; the values of AutoprovConsts.dbPhoneState.</summary>
    Public Enum PhoneStatus
        ok = AutoprovConsts.dbPhoneState.Active
        unregistered = AutoprovConsts.dbPhoneState.Unregistered
    End Enum

End Namespace

Namespace HelpersAutoprov.Enums.Sync

    ''' <summary>What a phone licence sync between servers asks for.</summary>
    Public Enum RequestType
        phonelicense_getlicenses = 1
        RegisterLicense = 2
    End Enum

End Namespace
