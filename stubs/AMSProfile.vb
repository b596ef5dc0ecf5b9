' Stand-in for the AMS.Profile library, which no registry serves: reads and writes values in an
' XML profile file of the form <profile><section name="..."><entry name="...">value</entry></section></profile>.
Namespace AMS.Profile
    Public Class Xml
        Public Property Name As String

        Public Function GetValue(ByVal section As String, ByVal entry As String) As Object
            Dim node As System.Xml.XmlNode = Load().SelectSingleNode(EntryPath(section, entry))
            If node Is Nothing Then
                Return Nothing
            End If
            Return node.InnerText
        End Function

        Public Function GetValue(ByVal section As String, ByVal entry As String, ByVal defaultValue As Object) As Object
            Dim value As Object = GetValue(section, entry)
            If value Is Nothing Then
                Return defaultValue
            End If
            Return value
        End Function

        ' Saves the file at once, adding the section or the entry when missing.
        Public Sub SetValue(ByVal section As String, ByVal entry As String, ByVal value As Object)
            Dim doc As System.Xml.XmlDocument = Load()
            If doc.DocumentElement Is Nothing Then
                doc.AppendChild(doc.CreateElement("profile"))
            End If
            Dim sectionNode As System.Xml.XmlNode = doc.DocumentElement.SelectSingleNode("section[@name='" & section & "']")
            If sectionNode Is Nothing Then
                sectionNode = AddNamedElement(doc, doc.DocumentElement, "section", section)
            End If
            Dim entryNode As System.Xml.XmlNode = sectionNode.SelectSingleNode("entry[@name='" & entry & "']")
            If entryNode Is Nothing Then
                entryNode = AddNamedElement(doc, sectionNode, "entry", entry)
            End If
            entryNode.InnerText = CStr(value)
            doc.Save(Name)
        End Sub

        Private Function Load() As System.Xml.XmlDocument
            Dim doc As New System.Xml.XmlDocument
            If System.IO.File.Exists(Name) Then
                doc.Load(Name)
            End If
            Return doc
        End Function

        Private Shared Function EntryPath(ByVal section As String, ByVal entry As String) As String
            Return "/*/section[@name='" & section & "']/entry[@name='" & entry & "']"
        End Function

        Private Shared Function AddNamedElement(ByVal doc As System.Xml.XmlDocument, ByVal parent As System.Xml.XmlNode, ByVal tag As String, ByVal name As String) As System.Xml.XmlNode
            Dim element As System.Xml.XmlElement = doc.CreateElement(tag)
            element.SetAttribute("name", name)
            Return parent.AppendChild(element)
        End Function
    End Class
End Namespace
