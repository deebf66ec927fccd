Namespace AutoprovSharedLibs.Enums.Services

    ''' <summary>Services one autoprovisioning server calls on another.</summary>
    Public Enum ServiceType
        pingserver = 0
    End Enum

End Namespace
