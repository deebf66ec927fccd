Imports System.IO

Namespace AutoprovLibs.v2

    ''' <summary>
    ''' The SDK library parameters of a scheme, plus the base parameters of the SDK version.
    ''' </summary>
    Public Class libParams
        Public Property Params As New List(Of HelpersAutoprov.PhoneParams.AprParam)
        Public Property BaseParams As New List(Of HelpersAutoprov.PhoneParams.AprParam)

        ''' <summary>True when the scheme's parameter holds "1" or "true".</summary>
        Public Function ParamValueIsTrue(name As String) As Boolean
            Dim param = Params.Find(Function(x) x.Name = name)
            Return param IsNot Nothing AndAlso (param.Value = "1" OrElse String.Equals(param.Value, "true", StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Reads App_Data/libparams_base_{version}.xml (&lt;LibParams&gt;&lt;Param Name="" Value=""/&gt;...);
        ''' a missing file gives an empty list.
        ''' </summary>
        Public Shared Function ReadBaseParams(version As Integer) As List(Of HelpersAutoprov.PhoneParams.AprParam)
            Dim result As New List(Of HelpersAutoprov.PhoneParams.AprParam)
            Dim fileName As String = Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data", String.Format("libparams_base_{0}.xml", version))
            If File.Exists(fileName) Then
                For Each el In XDocument.Load(fileName).Root.Elements("Param")
                    result.Add(New HelpersAutoprov.PhoneParams.AprParam(CStr(el.Attribute("Name")), CStr(el.Attribute("Value"))))
                Next
            End If
            Return result
        End Function
    End Class

End Namespace
