Imports System.Security.Cryptography
Imports System.Xml.Serialization

Namespace AutoprovLibs.v2017.Cloud

    Public Module CloudKeys
        ''' <summary>Key shared with the maker's master licence server (placeholder).</summary>
        Public Const AES_Encryption_SDK_INTERN_KEY As String = "YOUR_SDK_INTERN_KEY_HERE"
    End Module

    ''' <summary>The plain query string keys of a cloud request (requ, schemeguid, enabletraces, data).</summary>
    Public Class Request
        ''' <summary>
        ''' Holds the number of an Enums.RequestType, e.g. 3 for eLICLicensing_GetCode_By_ADCode.
        ''' </summary>
        Public Property requ As Integer
        Public Property SchemeGUID As String
        Public Property EnableTraces As String
        Public Property IsInternalRealod As String
        ''' <summary>The AES-encrypted licensing fields, ";"-separated name=value pairs.</summary>
        Public Property Data As String
    End Class

    Public Class IncomingParams

        ''' <summary>The licensing fields a softphone sends encrypted in a cloud request.</summary>
        Public Class Licensing
            Public Property SessionID As String
            Public Property SchemeGUID As String
            Public Property BrandID As Integer
            Public Property PartnerID As Integer
            Public Property LangCode As Integer
            Public Property LCID As Integer
            Public Property LicenseKey As String
            Public Property CustomerNumber As String
            Public Property PhoneState As Integer
            Public Property BuildNumber As String
            Public Property SoftwareVersion As String
            Public Property MachineID As String
            Public Property PrevMachineID As String
            Public Property SDKIsInDemoMode As Boolean
            Public Property LocalPCUsername As String
            Public Property LocalIP As String
            Public Property LocalUserIPAddress As String
            ''' <summary>HelpersLicenseForm.ParentWindow, by name or number.</summary>
            Public Property ParentWindow As String
        End Class

    End Class

    Public Class Response_Licensing

        ''' <summary>The licence state sent to the SDK.</summary>
        Public Class License
            Public Enum ActionType
                Registration = 0
                Unregistration = 1
                LicenseCheck = 2
            End Enum

            Public Property SchemeGUID As String
            Public Property BrandID As Integer
            Public Property MachineID As String
            Public Property CustomerNumber As String
            Public Property InvoiceNumber As String
            Public Property LicenseKey As String
            ''' <summary>
            ''' 1899-12-31 is the "no date" value: SetExpiryDays ignores any ValidUntil whose year
            ''' is 1899 or earlier.
            ''' </summary>
            Public Property LicenseDate As Date = New Date(1899, 12, 31)
            Public Property ValidUntil As Date = New Date(1899, 12, 31)
            Public Property TrialRequestedOn As Date = New Date(1899, 12, 31)
            ''' <summary>
            ''' SetExpiryDays fills these three from one TimeSpan as its parts, not as totals: 2
            ''' days 5 hours 40 minutes left gives 2, 5 and 40.
            ''' </summary>
            Public Property ExpiryDays As Integer
            Public Property ExpiryHours As Integer
            Public Property ExpiryMinutes As Integer
            Public Property IsActive As Boolean
            Public Property IsTrial As Boolean
            Public Property Registered As Boolean
            Public Property NumberOfLicenses As Integer
            Public Property RegisteredPhones As Integer
            Public Property SDKLicensedFunctionality As String
            Public Property ActionRegistrationSuccess As Boolean
            Public Property ActionUnregistrationSuccess As Boolean
            Public Property ActionLicenseCheckSuccess As Boolean
        End Class

    End Class

    ''' <summary>An error reported inside the cloud XML.</summary>
    Public Class Exception
        ''' <summary>
        ''' Inside this namespace the name Exception means this class, which is why the code here
        ''' writes System.Exception for the framework type. BuildXML writes Code and Message as the
        ''' code and message attributes of one Exception element each.
        ''' </summary>
        Public Property Code As Integer
        Public Property Message As String
    End Class

    ''' <summary>
    ''' A cloud answer takes these steps: clean the request, start the licence from it, set
    ''' ValidUntil before SetExpiryDays reads it, add the functionality, then BuildXML.
    ''' </summary>
    Public Class Tools

        ''' <summary>Normalises the decrypted request: the licence key is cleaned like a typed one.</summary>
        Public Shared Sub ParseRequestData(data As IncomingParams.Licensing)
            ' The key is overwritten in place, so ParseRequestData must run before
            ' InitResponseLicense for the answer to carry the cleaned key rather than the raw one.
            data.LicenseKey = AutoprovLibs.v1.JugglerLicenser.GetClearCode(data.LicenseKey)
        End Sub

        ''' <summary>A licence answer for the request: its key and ids, inactive, no dates (1899-12-31).</summary>
        Public Shared Function InitResponseLicense(request As IncomingParams.Licensing) As Response_Licensing.License
            ' InvoiceNumber gets "" so the serialiser writes an empty element for it. Strings left
            ' Nothing, such as SDKLicensedFunctionality, are left out of the XML. IsActive and the
            ' other flags stay False.
            Return New Response_Licensing.License With {
                .SchemeGUID = request.SchemeGUID,
                .BrandID = request.BrandID,
                .MachineID = request.MachineID,
                .CustomerNumber = request.CustomerNumber,
                .InvoiceNumber = "",
                .LicenseKey = request.LicenseKey
            }
        End Function

        ''' <summary>Time left until ValidUntil; 0 when there is no date (year 1899) or it has passed.</summary>
        Public Shared Sub SetExpiryDays(license As Response_Licensing.License)
            Dim left As TimeSpan = TimeSpan.Zero
            ' Example: ValidUntil one day, two hours and thirty minutes ahead gives 1, 2 and 30. A
            ' past date or one in 1899 leaves the span at zero.
            If license.ValidUntil.Year > 1899 AndAlso license.ValidUntil > Now Then left = license.ValidUntil - Now
            license.ExpiryDays = left.Days
            license.ExpiryHours = left.Hours
            license.ExpiryMinutes = left.Minutes
        End Sub

        ''' <summary>
        ''' The SDK functions to unlock: lib parameter \SDK\Functionality\Basic when unregistered or in
        ''' basic mode, else \SDK\Functionality\Licensed; the scheme's value wins over the base one.
        ''' </summary>
        Public Shared Function GetSDKFunctionality(params As AutoprovLibs.v2.libParams, unregistered As Boolean, isInBasicMode As Boolean) As String
            ' Either flag selects Basic; only when both are False is the Licensed name looked up.
            Dim name As String = If(unregistered Or isInBasicMode, "\SDK\Functionality\Basic", "\SDK\Functionality\Licensed")
            Dim param = params.Params.Find(Function(x) x.Name = name)
            ' The base list is asked only when the scheme has no parameter of that name. A scheme
            ' entry with an empty value still wins over the base one.
            If param Is Nothing Then param = params.BaseParams.Find(Function(x) x.Name = name)
            Return If(param Is Nothing, "", param.Value)
        End Function

        Public Shared Function GetSDKFunctionality(schemeGUID As String, unregistered As Boolean, isInBasicMode As Boolean) As String
            Dim profile = HelpersAutoprov.Profiles.GetProfile(schemeGUID)
            ' An unknown scheme gets an empty libParams, so both lookups miss and the result is
            ' "".
            Return GetSDKFunctionality(If(profile Is Nothing, New AutoprovLibs.v2.libParams, profile.LibParams), unregistered, isInBasicMode)
        End Function

        ''' <summary>
        ''' The cloud answer: &lt;Cloud_Licensing RequestType=".." TimeStamp=".."&gt; with the request,
        ''' the licence and the errors, as XML text or base64 of its UTF-8 bytes.
        ''' </summary>
        Public Shared Function BuildXML(globalLog As Boolean, errors As List(Of Exception), requestType As Enums.RequestType, request As IncomingParams.Licensing, license As Response_Licensing.License, Optional format As Enums.XmlOutputFormat = Enums.XmlOutputFormat.xml) As String
            ' TimeStamp is local time to the second, with no zone offset.
            Dim root As New XElement("Cloud_Licensing",
                                     New XAttribute("RequestType", requestType.ToString),
                                     New XAttribute("TimeStamp", Now.ToString("yyyy-MM-ddTHH:mm:ss")))
            ' The serialiser names each element after the class, giving Licensing and then License
            ' ahead of Exceptions. A Nothing request or license throws in ToXElement.
            root.Add(ToXElement(request), ToXElement(license))
            Dim exceptions As New XElement("Exceptions")
            ' When errors is Nothing, an empty Exceptions element is still written, so the element
            ' is always present.
            If errors IsNot Nothing Then
                For Each ex In errors
                    ' XAttribute rejects a Nothing value, so a missing message is written as an
                    ' empty attribute.
                    exceptions.Add(New XElement("Exception", New XAttribute("code", ex.Code), New XAttribute("message", If(ex.Message, ""))))
                Next
            End If
            root.Add(exceptions)

            ' Unindented single-line text; the base64 form encodes exactly these characters.
            Dim xml As String = root.ToString(SaveOptions.DisableFormatting)
            ' The exception only carries the XML text into the global log; it is never thrown.
            If globalLog Then HelpersAutoprov.Log.Global(New System.Exception(xml), "Cloud.Tools.BuildXML")
            If format = Enums.XmlOutputFormat.base64_encoded Then Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(xml))
            Return xml
        End Function

        Private Shared Function ToXElement(obj As Object) As XElement
            Dim doc As New XDocument
            Dim ns As New XmlSerializerNamespaces
            ' Mapping the empty prefix to the empty namespace keeps the serialiser from adding xsi
            ' and xsd namespace declarations to each element.
            ns.Add("", "")
            Using writer = doc.CreateWriter()
                Call New XmlSerializer(obj.GetType).Serialize(writer, obj, ns)
            End Using
            ' Root is read after the Using block because the writer commits its content to the
            ' document when it is closed.
            Return doc.Root
        End Function

    End Class

    ''' <summary>
    ''' AES-256-CBC for cloud data: the key is SHA-256 of the key text, a random IV leads the cipher
    ''' bytes, strings travel as base64. String failures come back as "[error] message".
    ''' </summary>
    Public Class AESCrypto

        ''' <summary>
        ''' SHA-256 always yields 32 bytes, so any key text becomes an AES-256 key. Encryption and
        ''' Decryption derive it the same way, so the same text decrypts what it encrypted.
        ''' </summary>
        Private Shared Function CreateAes(key As String) As Aes
            Dim aes As Aes = Aes.Create()
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7
            Using sha As SHA256 = SHA256.Create()
                aes.Key = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(If(key, "")))
            End Using
            Return aes
        End Function

        Public Class Encryption

            Public Shared Function Bytes2Bytes(data As Byte(), key As String) As Byte()
                Using aes As Aes = CreateAes(key)
                    ' A fresh random IV on each call makes equal plaintexts encrypt differently;
                    ' Decryption reads the IV back from the front of the data.
                    aes.GenerateIV()
                    Using encryptor = aes.CreateEncryptor()
                        Dim cipher As Byte() = encryptor.TransformFinalBlock(data, 0, data.Length)
                        ' Layout is IV (16 bytes) then cipher. For example, 20 plaintext bytes pad
                        ' to 32 under PKCS7, giving 48 bytes, or 64 base64 characters.
                        Dim result(aes.IV.Length + cipher.Length - 1) As Byte
                        aes.IV.CopyTo(result, 0)
                        cipher.CopyTo(result, aes.IV.Length)
                        Return result
                    End Using
                End Using
            End Function

            Public Shared Function String2String(text As String, key As String) As String
                Try
                    ' Failures come back as text, not exceptions. Base64 never contains "[" or a
                    ' space, so the "[error] " prefix tells a failure from a result.
                    Return Convert.ToBase64String(Bytes2Bytes(System.Text.Encoding.UTF8.GetBytes(If(text, "")), key))
                Catch ex As System.Exception
                    Return "[error] " & ex.Message
                End Try
            End Function

        End Class

        Public Class Decryption

            Public Shared Function Bytes2Bytes(data As Byte(), key As String) As Byte()
                Using aes As Aes = CreateAes(key)
                    Dim iv(15) As Byte
                    ' Data shorter than 16 bytes makes this copy throw. The 16 bytes match the IV
                    ' that Encryption placed in front.
                    Array.Copy(data, iv, 16)
                    aes.IV = iv
                    Using decryptor = aes.CreateDecryptor()
                        ' With a wrong key the PKCS7 padding check usually fails and throws rather
                        ' than returning garbage.
                        Return decryptor.TransformFinalBlock(data, 16, data.Length - 16)
                    End Using
                End Using
            End Function

            Public Shared Function String2String(text As String, key As String) As String
                Try
                    ' Invalid base64, a Nothing text and decryption failures are all caught here
                    ' and returned as "[error] " plus the message.
                    Return System.Text.Encoding.UTF8.GetString(Bytes2Bytes(Convert.FromBase64String(text), key))
                Catch ex As System.Exception
                    Return "[error] " & ex.Message
                End Try
            End Function

        End Class

    End Class

End Namespace

Namespace AutoprovLibs.v2017.Cloud.Enums

    ''' <summary>Cloud request types; the number travels as "requ" in the URL.</summary>
    Public Enum RequestType
        Licensing = 1
        LicenseInformation = 2
        eLICLicensing_GetCode_By_ADCode = 3
        eLICLicensing_GetResult = 4
    End Enum

    ''' <summary>
    ''' Selects whether BuildXML returns the XML text itself or base64 of its UTF-8 bytes; xml is
    ''' the default.
    ''' </summary>
    Public Enum XmlOutputFormat
        xml = 0
        base64_encoded = 1
    End Enum

End Namespace
