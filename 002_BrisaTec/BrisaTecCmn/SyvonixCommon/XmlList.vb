Namespace SyvonixCommon

    ''' <summary>A list of items written as the XML file that the pages' list controls draw.</summary>
    Public Class XmlList
        Inherits List(Of XmlListItem)

        ''' <summary>Writes &lt;ROOT&gt; with one &lt;node id caption type ...&gt; an item.</summary>
        Public Sub Write(ByVal filePath As String)
            Dim doc As New Xml.XmlDocument()
            doc.AppendChild(doc.CreateElement("ROOT"))
            For Each item As XmlListItem In Me
                Dim node As Xml.XmlElement = doc.CreateElement("node")
                node.SetAttribute("id", item.Id)
                node.SetAttribute("caption", item.Caption)
                node.SetAttribute("type", item.Type)
                For Each prop As KeyValuePair(Of String, Object) In item.AdditionalProps
                    node.SetAttribute(prop.Key, prop.Value & "")
                Next
                doc.DocumentElement.AppendChild(node)
            Next
            doc.Save(filePath)
        End Sub
    End Class

End Namespace
