Imports System.Globalization
Imports System.Resources

Namespace HelpersAutoprov.Helpers

    ''' <summary>
    ''' The page texts, embedded in this library from HelpersAutoprov/Resources/*.resx (English;
    ''' other languages fall back to it).
    ''' </summary>
    Public Class Resources

        ''' <summary>
        ''' The texts of the set (license when name is "", else e.g. messages) in the language lcid,
        ''' or defaultLCID when lcid is 0 or unknown.
        ''' </summary>
        Public Shared Function GetResourceManager(defaultLCID As Integer, lcid As Integer, name As String) As ResourceManager
            Dim culture As CultureInfo
            Try
                culture = New CultureInfo(If(lcid = 0, defaultLCID, lcid))
            Catch ex As CultureNotFoundException
                culture = New CultureInfo(defaultLCID)
            End Try
            Dim baseName As String = "HelpersAutoprov.Resources." & If(String.IsNullOrEmpty(name), "license", name)
            Return New CultureResourceManager(baseName, GetType(Resources).Assembly, culture)
        End Function

        ''' <summary>The text; "(NOT FOUND!) name" when the set has none. HTML-encoded when asked.</summary>
        Public Shared Function GetString(rm As ResourceManager, htmlEncode As Boolean, name As String) As String
            Dim text As String = rm.GetString(name)
            If text Is Nothing Then text = "(NOT FOUND!) " & name
            Return If(htmlEncode, HttpUtility.HtmlEncode(text), text)
        End Function

        ''' <summary>Sets value to the text, HTML-encoded and/or encoded for a quoted JavaScript string when asked.</summary>
        Public Shared Sub SetString(rm As ResourceManager, htmlEncode As Boolean, jsEncode As Boolean, name As String, ByRef value As String)
            value = GetString(rm, htmlEncode, name)
            If jsEncode Then value = HttpUtility.JavaScriptStringEncode(value)
        End Sub

        ''' <summary>A ResourceManager whose GetString(name) answers in the language it was made for.</summary>
        Private Class CultureResourceManager
            Inherits ResourceManager

            Private ReadOnly pCulture As CultureInfo

            Public Sub New(baseName As String, assembly As System.Reflection.Assembly, culture As CultureInfo)
                MyBase.New(baseName, assembly)
                pCulture = culture
            End Sub

            Public Overrides Function GetString(name As String) As String
                Return MyBase.GetString(name, pCulture)
            End Function
        End Class

    End Class

End Namespace
