Namespace AutoprovLibs.v1

    ''' <summary>
    ''' Cleans and formats licence keys (20 characters, shown as five blocks of four).
    ''' </summary>
    Public Class JugglerLicenser

        ''' <summary>
        ''' Keeps only letters and digits, upper-cased: " abcd-1234 " gives "ABCD1234". Nothing gives "".
        ''' </summary>
        Public Shared Function GetClearCode(licenseKey As String) As String
            If String.IsNullOrEmpty(licenseKey) Then Return ""
            Dim sb As New System.Text.StringBuilder
            For Each c As Char In licenseKey
                If Char.IsLetterOrDigit(c) Then sb.Append(Char.ToUpperInvariant(c))
            Next
            Return sb.ToString
        End Function

        Public Class Formating

            ''' <summary>
            ''' Groups the cleaned key by four with "-": a 20-character key gives five blocks.
            ''' </summary>
            Public Shared Function FormatCode(licenseKey As String) As String
                Dim key As String = GetClearCode(licenseKey)
                Dim sb As New System.Text.StringBuilder
                For i As Integer = 0 To key.Length - 1
                    If i > 0 AndAlso i Mod 4 = 0 Then sb.Append("-")
                    sb.Append(key(i))
                Next
                Return sb.ToString
            End Function

        End Class

    End Class

End Namespace
