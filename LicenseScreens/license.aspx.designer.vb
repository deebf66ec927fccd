''' <summary>
''' The markup license.aspx inherits this class from the compiled assembly, so it must be public
''' (the code file declares it without an access modifier).
''' </summary>
Partial Public Class licensing_calranex_v3_mia_license
End Class
