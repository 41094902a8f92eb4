' Stand-in for the outside AMS.Profile library: the Xml profile, which keeps settings in an XML file laid out as
' <profile><section name="..."><entry name="...">value</entry></section></profile>.
Imports System.Globalization
Imports System.Xml

Namespace AMS.Profile

    Public Class Xml

        ''' <summary>
        ''' The path of the XML profile file.
        ''' </summary>
        Public Property Name As String

        ''' <summary>
        ''' Writes value into entry of section, creating the file, the section and the entry as needed.
        ''' </summary>
        Public Sub SetValue(ByVal section As String, ByVal entry As String, ByVal value As Object)
            Dim doc As New XmlDocument
            If File.Exists(Name) Then
                doc.Load(Name)
            Else
                doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
            End If
            If doc.DocumentElement Is Nothing Then
                doc.AppendChild(doc.CreateElement("profile"))
            End If

            Dim sectionNode As XmlElement = GetNamedChild(doc.DocumentElement, "section", section)
            Dim entryNode As XmlElement = GetNamedChild(sectionNode, "entry", entry)
            entryNode.InnerText = Convert.ToString(value, CultureInfo.InvariantCulture)
            doc.Save(Name)
        End Sub

        ''' <summary>
        ''' The child element tagName whose name attribute is name, added when missing.
        ''' </summary>
        Private Shared Function GetNamedChild(ByVal parent As XmlElement, ByVal tagName As String, ByVal name As String) As XmlElement
            For Each node As XmlNode In parent.ChildNodes
                If node.NodeType = XmlNodeType.Element AndAlso node.Name = tagName AndAlso CType(node, XmlElement).GetAttribute("name") = name Then
                    Return CType(node, XmlElement)
                End If
            Next
            Dim child As XmlElement = parent.OwnerDocument.CreateElement(tagName)
            child.SetAttribute("name", name)
            parent.AppendChild(child)
            Return child
        End Function

    End Class

End Namespace
