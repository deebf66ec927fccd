Namespace HelpersObnorelPublic.Enums

    ''' <summary>Character sets for Common.GetRandomString.</summary>
    Public Enum RamdomType
        Alphabetic
        AlphaNumericUpper
    End Enum

End Namespace
