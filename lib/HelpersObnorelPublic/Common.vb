Namespace HelpersObnorelPublic

    Public Module Common

        ''' <summary>A random id of the given length from the hex digits of new GUIDs.</summary>
        Public Function NewGUID(length As Integer) As String
            Dim result As New System.Text.StringBuilder
            While result.Length < length
                result.Append(Guid.NewGuid.ToString("N"))
            End While
            Return result.ToString.Substring(0, length)
        End Function

    End Module

End Namespace
