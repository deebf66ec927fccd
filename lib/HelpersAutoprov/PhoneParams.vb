Namespace HelpersAutoprov

    ''' <summary>The parameters (name like "\License\ActivationID" and value) of a scheme and of a license file.</summary>
    Public Class PhoneParams

        Public Class AprParam
            Public Property Name As String
            Public Property Value As String

            Public Sub New()
            End Sub

            Public Sub New(name As String, value As String)
                Me.Name = name
                Me.Value = value
            End Sub
        End Class

        ''' <summary>The value of the first parameter of that name (case ignored); "" when there is none.</summary>
        Public Shared Function GetAprParamValue(params As List(Of AprParam), name As String) As String
            If params Is Nothing Then Return ""
            Dim param As AprParam = params.Find(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
            Return If(param Is Nothing, "", If(param.Value, ""))
        End Function

        ''' <summary>The parameters as the text of a parameter file: one "name=value" line each, in list order.</summary>
        Public Shared Function SerializeAprParams(params As List(Of AprParam)) As String
            Dim sb As New System.Text.StringBuilder
            For Each param As AprParam In params
                sb.Append(param.Name).Append("="c).Append(param.Value).Append(vbCrLf)
            Next
            Return sb.ToString
        End Function

    End Class

End Namespace
