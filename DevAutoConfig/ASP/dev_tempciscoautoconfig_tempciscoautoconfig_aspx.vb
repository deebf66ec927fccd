Namespace ASP
    Public Class dev_tempciscoautoconfig_tempciscoautoconfig_aspx
        Inherits Global.dev_tempCalranexAutoConfig_tempCalranexAutoConfig

        ''' <summary>
        ''' Points the page at its .aspx path and raises the request timeout.
        ''' </summary>
        Public Sub New()
            Me.AppRelativeVirtualPath = "~/dev/tempCalranexAutoConfig/tempCalranexAutoConfig.aspx"
            ' ScriptTimeout is counted in seconds.
            Server.ScriptTimeout = 30000000
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
            Get
                ' Page_ handlers are not wired by name, but the base Init handler still runs
                ' through its Handles clause.
                Return False
            End Get
        End Property
    End Class
End Namespace
