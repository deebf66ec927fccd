Option Strict On
Option Explicit On

Partial Public Class dev_tempCalranexAutoConfig_tempCalranexAutoConfig
    Implements System.Web.SessionState.IRequiresSessionState

    '''<summary>
    '''Profile Darstellung.
    '''</summary>
    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    '''<summary>
    '''ApplicationInstance Darstellung.
    '''</summary>
    Protected ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property
End Class
