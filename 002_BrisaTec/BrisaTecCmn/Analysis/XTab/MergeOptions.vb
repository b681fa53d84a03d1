Imports System.Xml.Serialization

Namespace Analysis.XTab

    <Serializable> Public Class TotalOptions
        ''' <summary>
        ''' A total is shown at the end under the caption Total unless changed.
        ''' </summary>
        Public Property Visible As Boolean = True
        Public Property ShowAtBeginning As Boolean
        Public Property Caption As String = "Total"
    End Class

    <Serializable> Public Class TotalsOptions
        ''' <summary>
        ''' Each axis gets its own TotalOptions object, so changing one total does not affect the
        ''' others.
        ''' </summary>
        Public Property Row As New TotalOptions()
        ''' <summary>
        ''' Row and column totals start visible, while question and edge totals start hidden.
        ''' </summary>
        Public Property Question As New TotalOptions() With {.Visible = False}
        Public Property Column As New TotalOptions()
        Public Property Edge As New TotalOptions() With {.Visible = False}
    End Class

    <Serializable> Public Class CaptionsOptions
        Public Property ShowCalculationCaptions As Boolean = True
        ''' <summary>
        ''' XmlSerializer writes public fields as well as read/write properties, so these plain
        ''' fields are saved with the options too.
        ''' </summary>
        Public QuestionCaptionsInTheirOwnRow, EmptyRowPerQuestion, EmptyRowPerResponse As Boolean
        Public Property ShowQuestionCaptionsInRow As Boolean = True
        Public Property ShowResponseCaptionsInRow As Boolean = True
        Public Property ShowQuestionCaptionsInColumn As Boolean = True
        Public Property ShowQuestionCaptionsInEdge As Boolean = True
        Public ShowColumnOrderLetterForSig, ShowColumnOrderLetterInTotal, ShowColumnOrderLetterInEdgeTotal, SuperposeResponses As Boolean
        Public QuestionCaptionTabType, QuestionCaptionTitleType, QuestionCaptionSuperpositionType As Integer
    End Class

    <Serializable> Public Class SuppressionOptions
        Public Property Activate As Boolean
        Public Property ThresholdValue As Integer
    End Class

    <Serializable> Public Class SuppressionsOptions
        Public Property Row As New SuppressionOptions()
        Public Property Column As New SuppressionOptions()
        Public Property Edge As New SuppressionOptions()
        Public UseUnweightingData, Enabled3WaySuppression As Boolean
    End Class

    <Serializable> Public Class SortingsOptions
        Public Row, Column, Edge As Integer
        Public Property UseUnweightingData As Boolean
    End Class

    <Serializable> Public Class BreaksOptions
        Public Property CalculationAlignment As Integer
        Public OnePagePerQuestionInRow, OnePagePerQuestionInColumn, OnePagePerResponseInEdge, BreakRowFirst, BreakAccordingToPageLayout, CopyTotalRowsInBreaks,
            CopyTotalColumnInBreaks, RunBrokenTabsIndependently, Transpose, OnePageForEveryThing, GroupSuperposableQuestionInRows, OverwriteSubPopulation As Boolean
    End Class

    <Serializable> Public Class NumberFormatOptions
        Public Property Digits As Integer
        Public ShowPercentageSign, WrapTextWithParenthesis, EnableZeroReplacement, EnableSmallReplacement As Boolean
        ''' <summary>
        ''' Replacement texts are returned as they are, without the percent sign or parentheses that
        ''' Format adds to numbers.
        ''' </summary>
        Public Property ReplaceZeroBy As String = "-"
        Public Property ReplaceSmallBy As String = "*"
        Public Property ReplaceSmallThreshold As Integer

        ''' <summary>The value written as these options say.</summary>
        Public Function Format(ByVal value As Double) As String
            If EnableZeroReplacement AndAlso value = 0 Then Return ReplaceZeroBy
            If EnableSmallReplacement AndAlso value <> 0 AndAlso value < ReplaceSmallThreshold Then Return ReplaceSmallBy
            ' The invariant culture always gives a point as decimal separator. With Digits 1 and
            ' the percent sign on, 12.345 becomes 12.3%, and with WrapTextWithParenthesis it
            ' becomes (12.3%).
            Dim text As String = value.ToString("F" & Digits, Globalization.CultureInfo.InvariantCulture) & If(ShowPercentageSign, "%", "")
            Return If(WrapTextWithParenthesis, "(" & text & ")", text)
        End Function
    End Class

    <Serializable> Public Class NumberFormattingsOptions
        ''' <summary>
        ''' Counts show no decimals, percentages one decimal with a percent sign, and other values
        ''' two decimals.
        ''' </summary>
        Public Property Count As New NumberFormatOptions()
        Public Property Percentage As New NumberFormatOptions() With {.Digits = 1, .ShowPercentageSign = True}
        Public Property Other As New NumberFormatOptions() With {.Digits = 2}
    End Class

    <Serializable> Public Class MarginsOptions
        Public Left, Right, Top, Bottom As Double
    End Class

    <Serializable> Public Class TitleOptions
        Public Property Visible As Boolean = True
        Public Property LocationTop As Double
        Public Property Alignment As Integer
    End Class

    <Serializable> Public Class CellSizeOptions
        Public HeightMin, HeightMax, WidthMin, WidthMax As Double
    End Class

    <Serializable> Public Class SizesOptions
        Public Property Margins As New MarginsOptions()
        Public Property Title As New TitleOptions()
        Public Property DefaultCells As New CellSizeOptions()
        Public Property TitleCells As New CellSizeOptions()
        Public SameColumnsWidth, SameRowsHeight As Boolean
    End Class

    <Serializable> Public Class HeaderOptions
        Public Property Left As String = ""
        Public Property Center As String = ""
        Public Property Right As String = ""
        Public Property Height As Double
    End Class

    <Serializable> Public Class HeadersOptions
        Public Property Headers As New HeaderOptions()
        Public Property Footers As New HeaderOptions()
        Public Property TopLeft As String = ""
    End Class

    <Serializable> Public Class ChartOptions
        Public OnePagePerQuestionInRow, OnePagePerQuestionInColumn, BreakRowFirst, Transpose As Boolean
    End Class

    Public Interface IMergeOptionsExport
        Property ImageType As Integer
        Property IsOneTabPerSheet As Boolean
        Property IsSingleDocument As Boolean
        Property IsSummaryPage As Boolean
        Property SummaryNumeralResult As String
        Property SummaryNumeralPage As String
        ReadOnly Property SummaryHeader As HeaderOptions
        ReadOnly Property SummaryFooter As HeaderOptions
        Function ToXml() As String
    End Interface

    <Serializable> Public Class MergeOptionsExport
        Implements IMergeOptionsExport
        Public Property ImageType As Integer Implements IMergeOptionsExport.ImageType
        Public Property IsOneTabPerSheet As Boolean Implements IMergeOptionsExport.IsOneTabPerSheet
        Public Property IsSingleDocument As Boolean Implements IMergeOptionsExport.IsSingleDocument
        Public Property IsSummaryPage As Boolean Implements IMergeOptionsExport.IsSummaryPage
        Public Property SummaryNumeralResult As String = "" Implements IMergeOptionsExport.SummaryNumeralResult
        Public Property SummaryNumeralPage As String = "" Implements IMergeOptionsExport.SummaryNumeralPage
        ''' <summary>
        ''' These are read/write here, though the interface only reads them, because XmlSerializer
        ''' needs a setter to write and read a class-typed property.
        ''' </summary>
        Public Property SummaryHeader As New HeaderOptions() Implements IMergeOptionsExport.SummaryHeader
        Public Property SummaryFooter As New HeaderOptions() Implements IMergeOptionsExport.SummaryFooter

        ''' <summary>
        ''' Having no XmlRoot, the class is written under an element named MergeOptionsExport, which
        ''' is what GetExportOptions expects.
        ''' </summary>
        Public Function ToXml() As String Implements IMergeOptionsExport.ToXml
            Return MergeOptionsFactory.Serialize(Me)
        End Function
    End Class

    Public Interface IMergeOptions
        ReadOnly Property Totals As TotalsOptions
        ReadOnly Property Captions As CaptionsOptions
        ReadOnly Property Suppressions As SuppressionsOptions
        ReadOnly Property Sortings As SortingsOptions
        ReadOnly Property Breaks As BreaksOptions
        ReadOnly Property NumberFormattings As NumberFormattingsOptions
        ReadOnly Property Sizes As SizesOptions
        ReadOnly Property Headers As HeadersOptions
        ReadOnly Property Chart As ChartOptions
        ''' <summary>
        ''' Export is the only settable member of the interface, so a whole export options object
        ''' can be swapped in.
        ''' </summary>
        Property Export As IMergeOptionsExport
        Function ToXml() As String
    End Interface

    ''' <summary>The options of a table, kept as the XML that XmlSerializer writes.</summary>
    <Serializable, XmlRoot("MergeOptions")> Public Class MergeOptions
        Implements IMergeOptions
        ''' <summary>
        ''' Every group is created with the options, so a new MergeOptions never has Nothing groups;
        ''' when reading, XmlSerializer replaces each group present in the XML.
        ''' </summary>
        Public Property Totals As New TotalsOptions() Implements IMergeOptions.Totals
        Public Property Captions As New CaptionsOptions() Implements IMergeOptions.Captions
        Public Property Suppressions As New SuppressionsOptions() Implements IMergeOptions.Suppressions
        Public Property Sortings As New SortingsOptions() Implements IMergeOptions.Sortings
        Public Property Breaks As New BreaksOptions() Implements IMergeOptions.Breaks
        Public Property NumberFormattings As New NumberFormattingsOptions() Implements IMergeOptions.NumberFormattings
        Public Property Sizes As New SizesOptions() Implements IMergeOptions.Sizes
        Public Property Headers As New HeadersOptions() Implements IMergeOptions.Headers
        Public Property Chart As New ChartOptions() Implements IMergeOptions.Chart
        ''' <summary>
        ''' This is the member XmlSerializer writes; Export below is ignored by it and only gives
        ''' another view of the same object.
        ''' </summary>
        Public Property ExportOptions As New MergeOptionsExport()

        <XmlIgnore> Public Property Export As IMergeOptionsExport Implements IMergeOptions.Export
            Get
                Return ExportOptions
            End Get
            Set(ByVal value As IMergeOptionsExport)
                ' Only a MergeOptionsExport can be stored: any other implementation makes CType
                ' throw InvalidCastException, while Nothing is stored as Nothing.
                ExportOptions = CType(value, MergeOptionsExport)
            End Set
        End Property

        Public Function ToXml() As String Implements IMergeOptions.ToXml
            Return MergeOptionsFactory.Serialize(Me)
        End Function
    End Class

    Public Class MergeOptionsFactory
        ''' <summary>
        ''' A fresh set of options with every default from the classes above.
        ''' </summary>
        Public Shared Function GetMergeOptions() As IMergeOptions
            Return New MergeOptions()
        End Function

        ''' <summary>
        ''' node must be a MergeOptions element, as ToXml writes; XmlSerializer throws
        ''' InvalidOperationException on another root name, and members absent from the XML keep
        ''' their defaults.
        ''' </summary>
        Public Shared Function GetMergeOptions(ByVal node As Xml.XmlElement) As IMergeOptions
            Return CType(New XmlSerializer(GetType(MergeOptions)).Deserialize(New Xml.XmlNodeReader(node)), IMergeOptions)
        End Function

        ''' <summary>The export options that ToXml wrote (element MergeOptionsExport).</summary>
        Public Shared Function GetExportOptions(ByVal node As Xml.XmlElement) As IMergeOptionsExport
            ' It reads what MergeOptionsExport.ToXml writes; inside a MergeOptions document the
            ' same data sits under an element named ExportOptions, which does not match as a root
            ' here.
            Return CType(New XmlSerializer(GetType(MergeOptionsExport)).Deserialize(New Xml.XmlNodeReader(node)), IMergeOptionsExport)
        End Function

        ''' <summary>
        ''' Parses a whole XML string and returns its root, so ToXml output can be passed to
        ''' GetMergeOptions or GetExportOptions.
        ''' </summary>
        Friend Shared Function ToElement(ByVal xml As String) As Xml.XmlElement
            Dim doc As New Xml.XmlDocument()
            ' LoadXml throws XmlException on text that is not well-formed.
            doc.LoadXml(xml)
            Return doc.DocumentElement
        End Function

        ''' <summary>
        ''' Serializes by the runtime type, so MergeOptions and MergeOptionsExport each get their
        ''' own root. Mapping the empty prefix to the empty namespace keeps the xsi and xsd
        ''' declarations off the root, and the StringWriter makes the XML declaration say utf-16.
        ''' </summary>
        Friend Shared Function Serialize(ByVal options As Object) As String
            Using w As New StringWriter()
                Dim ns As New XmlSerializerNamespaces()
                ns.Add("", "")
                Call New XmlSerializer(options.GetType()).Serialize(w, options, ns)
                Return w.ToString()
            End Using
        End Function
    End Class

End Namespace
