Imports System.Xml

Namespace SyvonixChart

    ''' <summary>The numbers a chart draws: one value per category in each series.</summary>
    Public Class ChartData
        Public ReadOnly Categories As New List(Of String)
        Public ReadOnly SeriesNames As New List(Of String)
        Public ReadOnly Values As New List(Of Double())
    End Class

    Public Class ChartDataFactory
        ''' <summary>Data of an XML file &lt;data&gt;&lt;c&gt;category&lt;/c&gt;...&lt;s n="series"&gt;v1;v2...&lt;/s&gt;...&lt;/data&gt;.</summary>
        Public Shared Function FromXmlFile(ByVal path As String, ByVal context As Object) As ChartData
            ' With no resolver, external DTDs and entities named in the file are not loaded.
            Dim doc As New XmlDocument() With {.XmlResolver = Nothing}
            doc.Load(path)
            Dim data As New ChartData()
            ' SelectNodes("c") only matches direct children of the root, in document order.
            For Each c As XmlNode In doc.DocumentElement.SelectNodes("c")
                data.Categories.Add(c.InnerText)
            Next
            ' One series per s element. Values are split on ";" and parsed with the invariant
            ' culture, so "1.5;2" gives {1.5, 2}. A value such as "1,5" or an empty item throws a
            ' FormatException, which reaches the caller.
            For Each s As XmlElement In doc.DocumentElement.SelectNodes("s")
                data.SeriesNames.Add(s.GetAttribute("n"))
                data.Values.Add(s.InnerText.Split(";"c).Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToArray())
            Next
            Return data
        End Function
    End Class

End Namespace
