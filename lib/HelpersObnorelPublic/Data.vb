Namespace HelpersObnorelPublic.Data

    ''' <summary>
    ''' Serialisation helpers. Objects, lists and generics go through XmlSerializer, data sets as XML
    ''' with schema, the untyped DeserializeObject through BinaryFormatter. With encrypt (or a key for
    ''' the untyped one) the bytes are AES-256-CBC encrypted with key and IV taken from the SHA-256 hex
    ''' of the key (characters 0-31 and 31-46).
    ''' </summary>
    Public Module DataTools

        ''' <summary>The cipher of the encrypted forms for the key (the stand-in licence server speaks it too).</summary>
        Public Function Cipher(key As String) As Crypt.AES
            Dim hash As String = Crypt.SHA.GenerateSHAString(key, Crypt.SHA.SHALength.SHA256)
            Return New Crypt.AES(hash.Substring(0, 32), hash.Substring(31, 16), 256, System.Security.Cryptography.CipherMode.CBC, System.Text.Encoding.UTF8)
        End Function

        Private Function Protect(data As Byte(), encrypt As Boolean, key As String) As Byte()
            Return If(encrypt, Cipher(key).EncryptData(data), data)
        End Function

        Private Function Unprotect(data As Byte(), encrypted As Boolean, key As String) As Byte()
            Return If(encrypted, Cipher(key).DecryptData(data), data)
        End Function

        ''' <summary>The object as XmlSerializer UTF-8 bytes, encrypted with the key when asked.</summary>
        Public Function SerializeObject(obj As Object, encrypt As Boolean, key As String) As Byte()
            Using stream As New System.IO.MemoryStream
                Dim serializer As New System.Xml.Serialization.XmlSerializer(obj.GetType)
                serializer.Serialize(stream, obj)
                Return Protect(stream.ToArray, encrypt, key)
            End Using
        End Function

        ''' <summary>The list as XmlSerializer UTF-8 bytes, encrypted with the key when asked.</summary>
        Public Function SerializeList(list As IList, encrypt As Boolean, key As String) As Byte()
            Return SerializeObject(list, encrypt, key)
        End Function

        ''' <summary>The data set as XML with schema, encrypted with the key when asked.</summary>
        Public Function SerializeDataset(ds As DataSet, encrypt As Boolean, key As String) As Byte()
            Using stream As New System.IO.MemoryStream
                ds.WriteXml(stream, XmlWriteMode.WriteSchema)
                Return Protect(stream.ToArray, encrypt, key)
            End Using
        End Function

        ''' <summary>Reads what SerializeObject wrote (decrypting with the key when encrypted).</summary>
        Public Function DeserializeObject(Of T)(data As Byte(), encrypted As Boolean, key As String) As T
            Using stream As New System.IO.MemoryStream(Unprotect(data, encrypted, key))
                Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(T))
                Return CType(serializer.Deserialize(stream), T)
            End Using
        End Function

        ''' <summary>A BinaryFormatter object, decrypted with the key when one is given; Nothing with the
        ''' reason in errorString on failure.</summary>
        Public Function DeserializeObject(ByRef errorString As String, data As Byte(), key As String) As Object
            Try
                errorString = String.Empty
                Using stream As New System.IO.MemoryStream(Unprotect(data, Not String.IsNullOrEmpty(key), key))
                    Return New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter().Deserialize(stream)
                End Using
            Catch ex As Exception
                errorString = ex.Message
                Return Nothing
            End Try
        End Function

        ''' <summary>The object serialised by XmlSerializer under the given root element name.</summary>
        Public Function GenericToXML(obj As Object, rootName As String) As System.Xml.XmlDocument
            Dim serializer As New System.Xml.Serialization.XmlSerializer(obj.GetType, New System.Xml.Serialization.XmlRootAttribute(rootName))
            Dim xmlDoc As New System.Xml.XmlDocument
            Using stream As New System.IO.MemoryStream
                serializer.Serialize(stream, obj)
                stream.Position = 0
                xmlDoc.Load(stream)
            End Using
            Return xmlDoc
        End Function

        ''' <summary>
        ''' A new T whose public writable properties are set from "name=value" pairs split by the
        ''' separator (a leading "?" is skipped, names match ignoring case, values are URL-decoded).
        ''' Values that do not convert to the property's type leave it unset.
        ''' </summary>
        Public Function QueryStringToObject(Of T As New)(text As String, separator As String) As T
            Dim result As New T
            For Each pair As String In If(text, "").TrimStart("?"c).Split({separator}, StringSplitOptions.RemoveEmptyEntries)
                Dim pos As Integer = pair.IndexOf("="c)
                Dim name As String = HttpUtility.UrlDecode(If(pos < 0, pair, pair.Substring(0, pos)))
                Dim value As String = If(pos < 0, "", HttpUtility.UrlDecode(pair.Substring(pos + 1)))
                Dim prop = GetType(T).GetProperty(name, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
                If prop Is Nothing OrElse Not prop.CanWrite Then Continue For
                Try
                    prop.SetValue(result, ConvertValue(value, prop.PropertyType))
                Catch ex As Exception
                End Try
            Next
            Return result
        End Function

        Private Function ConvertValue(value As String, type As Type) As Object
            If type Is GetType(String) Then Return value
            If type.IsEnum Then Return [Enum].Parse(type, value, True)
            If type Is GetType(Boolean) AndAlso IsNumeric(value) Then Return CInt(value) <> 0
            Return Convert.ChangeType(value, type, System.Globalization.CultureInfo.InvariantCulture)
        End Function

    End Module

End Namespace
