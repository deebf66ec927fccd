Namespace HelpersAutoprov

    Public Class Consts

        ''' <summary>True while the configuration asks for the global log (logging type "99"); Global sets it per request.</summary>
        Public Shared g_GLOBAL_LOG As Boolean = False

        Public Class Licensing
            ''' <summary>Counter the license splash page resets on each load.</summary>
            Public Shared TEMP_Counter As Integer = 0
        End Class

    End Class

End Namespace
