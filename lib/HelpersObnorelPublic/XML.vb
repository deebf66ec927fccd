Namespace HelpersObnorelPublic.XML

    Public Module XmlBuilder

        ''' <summary>A name and value written as an attribute by XmlAppendNode.</summary>
        Public Class XmlNodeAttribute
            Public Property Name As String
            Public Property Value As String

            Public Sub New(name As String, value As String)
                Me.Name = name
                Me.Value = value
            End Sub
        End Class

        ''' <summary>A document with the UTF-8 declaration (ChildNodes(0)) and the named root element (ChildNodes(1)).</summary>
        Public Function XmlInitXmlDoc(rootName As String) As System.Xml.XmlDocument
            Dim xmlDoc As New System.Xml.XmlDocument
            xmlDoc.AppendChild(xmlDoc.CreateXmlDeclaration("1.0", "UTF-8", Nothing))
            xmlDoc.AppendChild(xmlDoc.CreateElement(rootName))
            Return xmlDoc
        End Function

        ''' <summary>Appends an element with the given inner text to the parent and returns it.</summary>
        Public Function XmlAppendNode(xmlDoc As System.Xml.XmlDocument, parent As System.Xml.XmlNode, name As String, value As String) As System.Xml.XmlNode
            Return XmlAppendNode(xmlDoc, parent, name, New List(Of XmlNodeAttribute), value)
        End Function

        ''' <summary>Appends an element with one attribute and the given inner text to the parent and returns it.</summary>
        Public Function XmlAppendNode(xmlDoc As System.Xml.XmlDocument, parent As System.Xml.XmlNode, name As String, attribute As XmlNodeAttribute, value As String) As System.Xml.XmlNode
            Return XmlAppendNode(xmlDoc, parent, name, New List(Of XmlNodeAttribute) From {attribute}, value)
        End Function

        ''' <summary>Appends an element with the attributes and the given inner text to the parent and returns it.</summary>
        Public Function XmlAppendNode(xmlDoc As System.Xml.XmlDocument, parent As System.Xml.XmlNode, name As String, attributes As List(Of XmlNodeAttribute), value As String) As System.Xml.XmlNode
            Dim element As System.Xml.XmlElement = xmlDoc.CreateElement(name)
            For Each attribute As XmlNodeAttribute In attributes
                element.SetAttribute(attribute.Name, attribute.Value)
            Next
            If Not String.IsNullOrEmpty(value) Then element.InnerText = value
            parent.AppendChild(element)
            Return element
        End Function

        ''' <summary>Writes the document (text/xml, UTF-8, indented when asked) as the whole answer of the current request and ends it.</summary>
        Public Sub XmlResponseToPage(xmlDoc As System.Xml.XmlDocument, indent As Boolean)
            Dim data As Byte() = If(indent, System.Text.Encoding.UTF8.GetBytes(Converts.IndentXML(xmlDoc)), Converts.XmlDocToBytes(xmlDoc))
            HTTP.ResponseBYTE(data, "", HTTP.ResponseType.TextXml, System.Text.Encoding.UTF8, False)
        End Sub

    End Module

    Public Module Converts

        ''' <summary>The document as indented text.</summary>
        Public Function IndentXML(xmlDoc As System.Xml.XmlDocument) As String
            Dim settings As New System.Xml.XmlWriterSettings With {.Indent = True, .OmitXmlDeclaration = False}
            Using text As New Utf8StringWriter, writer As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(text, settings)
                xmlDoc.Save(writer)
                writer.Flush()
                Return text.ToString
            End Using
        End Function

        ''' <summary>The document as UTF-8 bytes (without byte order mark).</summary>
        Public Function XmlDocToBytes(xmlDoc As System.Xml.XmlDocument) As Byte()
            Dim settings As New System.Xml.XmlWriterSettings With {.Encoding = New System.Text.UTF8Encoding(False)}
            Using stream As New System.IO.MemoryStream, writer As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(stream, settings)
                xmlDoc.Save(writer)
                writer.Flush()
                Return stream.ToArray
            End Using
        End Function

        ''' <summary>A StringWriter that declares UTF-8, so the indented text says encoding="utf-8".</summary>
        Private Class Utf8StringWriter
            Inherits System.IO.StringWriter
            Public Overrides ReadOnly Property Encoding As System.Text.Encoding
                Get
                    Return New System.Text.UTF8Encoding(False)
                End Get
            End Property
        End Class

    End Module

End Namespace
