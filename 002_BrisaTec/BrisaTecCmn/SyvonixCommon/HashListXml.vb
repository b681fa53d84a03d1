Imports System.Xml

Namespace SyvonixCommon

    Partial Public Class HashList

        ''' <summary>Loads &lt;HashList&gt;&lt;Item Key="..." Value="..."/&gt;...&lt;/HashList&gt;; False when the text is no such XML.</summary>
        Public Function FromXml(ByVal xml As String) As Boolean
            Dim doc As New XmlDocument()
            Try
                doc.LoadXml(xml)
            Catch ex As XmlException
                ' Malformed text returns before any entry is added, so the list is left unchanged.
                Return False
            End Try
            For Each node As XmlElement In doc.SelectNodes("/HashList/Item")
                ' Adds or overwrites the key; a missing attribute reads as "", and values stay
                ' strings. A well-formed document with another root adds nothing yet returns True.
                Me(node.GetAttribute("Key")) = node.GetAttribute("Value")
            Next
            Return True
        End Function

    End Class

End Namespace
