Namespace HelpersAutoprov

    ''' <summary>
    ''' The phone ID (LICID) a softphone sends. Its left part, before the first "-", names the device;
    ''' a LICID without "-" is its own left part.
    ''' </summary>
    Public Class LICID

        ''' <summary>Trims licID (Nothing becomes "") and gives its left part in licID_Left.</summary>
        Public Shared Sub ParseLICID(ByRef licID As String, ByRef licID_Left As String)
            licID = If(licID, "").Trim
            Dim pos As Integer = licID.IndexOf("-"c)
            licID_Left = If(pos < 0, licID, licID.Substring(0, pos))
        End Sub

        ''' <summary>
        ''' The status of the phone on the key: the entry with this licID, else (unless exactOnly)
        ''' one with the same left part, else one with previousLicID. unregistered when none is listed.
        ''' </summary>
        Public Shared Function GetPhoneStatus(key As AutoprovLibs.v1.KeysLicense.Autoprovisioning.JugglerKey, licID As String, licID_Left As String, previousLicID As String, exactOnly As Boolean) As Enums.PhoneStatus
            Dim phones = key.PhoneIDs
            Dim phone = phones.Find(Function(x) x.PhoneId = licID)
            If phone Is Nothing AndAlso Not exactOnly Then
                If Not String.IsNullOrEmpty(licID_Left) Then
                    phone = phones.Find(Function(x)
                                            Dim left As String = Nothing
                                            Dim id As String = x.PhoneId
                                            ParseLICID(id, left)
                                            Return left = licID_Left
                                        End Function)
                End If
                If phone Is Nothing AndAlso Not String.IsNullOrEmpty(previousLicID) Then
                    phone = phones.Find(Function(x) x.PhoneId = previousLicID)
                End If
            End If
            Return If(phone Is Nothing, Enums.PhoneStatus.unregistered, CType(phone.PhoneStatus, Enums.PhoneStatus))
        End Function

    End Class

End Namespace
