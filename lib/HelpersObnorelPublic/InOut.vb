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

        ''' <summary>Writes the bytes to the file (creating its folder); False with the reason in errorString on failure.</summary>
        Public Function BytesToFile(ByRef errorString As String, data As Byte(), path As String) As Boolean
            Try
                errorString = String.Empty
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(path)))
                System.IO.File.WriteAllBytes(path, data)
                Return True
            Catch ex As Exception
                errorString = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Writes the text to the file (creating its folder), in UTF-8 when encoding is Nothing; False on failure.</summary>
        Public Function WriteTextData(path As String, text As String, encoding As System.Text.Encoding) As Boolean
            Try
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(path)))
                System.IO.File.WriteAllText(path, text, If(encoding, System.Text.Encoding.UTF8))
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>True when the file exists and can be opened for reading.</summary>
        Public Function FileIsAccessible(path As String) As Boolean
            Try
                Using System.IO.File.OpenRead(path)
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function

    End Module

End Namespace
