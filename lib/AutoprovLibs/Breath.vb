Namespace AutoprovLibs.Breath

    ''' <summary>
    ''' Results of the softphone licensing handlers. Same members and values as in
    ''' HelpersAutoprov.Enums.ResponseStatus, which the handlers name in their answers.
    ''' </summary>
    Public Enum ResponseStatus
        RegistrationSuccess = 9201
        Error_72279_ActivationKeyInvalid = 72279
        Error_72281_SoftwareTypeAlreadyActivated = 72281
        Error_72307_CreateApiServiceLicenseCodeFailed = 72307
        Error_73031_ActivationKeyIsDeactivat = 73031
        Success_75001_DoStatusRegisteredSuccess = 75001
        Error_79501_NotRegistered = 79501
        Error_79666_DatabaseRowNotFound = 79666
    End Enum

End Namespace
