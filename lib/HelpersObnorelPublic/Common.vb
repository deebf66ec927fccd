Namespace HelpersObnorelPublic

    Public Module Common

        Public Enum Base64Coding
            UTF8
        End Enum

        ''' <summary>A random id of the given length from the hex digits of new GUIDs.</summary>
        Public Function NewGUID(length As Integer) As String
            Dim result As New System.Text.StringBuilder
            While result.Length < length
                result.Append(Guid.NewGuid.ToString("N"))
            End While
            Return result.ToString.Substring(0, length)
        End Function

        ''' <summary>A random string of the given length drawn from the characters of the type.</summary>
        Public Function GetRandomString(length As Integer, type As Enums.RamdomType) As String
            Dim chars As String
            Select Case type
                Case Enums.RamdomType.Alphabetic : chars = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"
                Case Else : chars = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
            End Select
            Dim bytes(length - 1) As Byte
            Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider
                rng.GetBytes(bytes)
            End Using
            Dim result As New System.Text.StringBuilder(length)
            For Each b As Byte In bytes
                result.Append(chars(b Mod chars.Length))
            Next
            Return result.ToString
        End Function

        ''' <summary>The items' texts joined with the separator.</summary>
        Public Function ArrayToString(items As IEnumerable, separator As String) As String
            Dim parts As New List(Of String)
            For Each item In items
                parts.Add(Convert.ToString(item))
            Next
            Return String.Join(separator, parts)
        End Function

        ''' <summary>True when both texts are equal ignoring case; Nothing counts as "".</summary>
        Public Function StringsEqual(a As String, b As String) As Boolean
            Return String.Equals(If(a, ""), If(b, ""), StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>True when the text starts with the prefix ignoring case; Nothing counts as "".</summary>
        Public Function StringStartsWith(text As String, prefix As String) As Boolean
            Return If(text, "").StartsWith(If(prefix, ""), StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Decodes Base64 text into a string of the given encoding.</summary>
        Public Function Base64Decode(text As String, coding As Base64Coding) As String
            Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(text))
        End Function

        ''' <summary>A byte count as readable text, e.g. "1.5 KB" (1024 based, or 1000 based with decimalUnits).</summary>
        Public Function GetFileSize(length As Long, decimalUnits As Boolean) As String
            Dim unit As Double = If(decimalUnits, 1000, 1024)
            Dim units As String() = {"B", "KB", "MB", "GB", "TB"}
            Dim size As Double = length
            Dim i As Integer = 0
            While size >= unit AndAlso i < units.Length - 1
                size /= unit
                i += 1
            End While
            Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:0.##} {1}", size, units(i))
        End Function

    End Module

End Namespace
