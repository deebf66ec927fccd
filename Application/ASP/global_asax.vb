Namespace ASP
    ''' <summary>The application class as the designer files of the pages name it; Mono generates its own from Global.asax.</summary>
    Public Class global_asax
        Inherits Global.Global
    End Class
End Namespace
