Namespace HelpersObnorelPublic

    Public Module InOut

        ''' <summary>The file's bytes; Nothing with the reason in errorString when it cannot be read.</summary>
        Public Function FileToByteArray(ByRef errorString As String, path As String) As Byte()
            Try
                errorString = String.Empty
                Return System.IO.File.ReadAllBytes(path)
            Catch ex As Exception
                errorString = ex.Message
                Return Nothing
            End Try
        End Function

    End Module

End Namespace
