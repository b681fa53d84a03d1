Namespace Analysis.XTab

    ''' <summary>Export options of merged results, kept as the XML the client sends.</summary>
    Public Interface IMergeOptionsExport
        Function ToXml() As String
    End Interface

    Partial Public Class MergeOptionsFactory
        Private Class ExportOptions
            Implements IMergeOptionsExport
            Public Xml As String
            Public Function ToXml() As String Implements IMergeOptionsExport.ToXml
                Return Xml
            End Function
        End Class

        Public Shared Function GetExportOptions(ByVal node As System.Xml.XmlElement) As IMergeOptionsExport
            Return New ExportOptions With {.Xml = node.OuterXml}
        End Function

        Friend Shared Function ToElement(ByVal xml As String) As System.Xml.XmlElement
            Dim doc As New System.Xml.XmlDocument()
            doc.LoadXml(xml)
            Return doc.DocumentElement
        End Function
    End Class

End Namespace
