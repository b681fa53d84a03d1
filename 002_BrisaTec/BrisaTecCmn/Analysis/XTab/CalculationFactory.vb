Imports SyvonixCommon
Imports SyvonixSurvey
Imports SyvonixUsers

Namespace Analysis.XTab

    ''' <summary>
    ''' Simple has the same value 0 as eQualitative, so the two names compare equal and a stored 0
    ''' cannot tell them apart; GetStandardCollection maps its third field 0 or 1 onto eQualitative
    ''' or eNumeric.
    ''' </summary>
    Public Enum eCalculationType
        eQualitative = 0
        eNumeric = 1
        Simple = 0
    End Enum

    ''' <summary>
    ''' CalculationFactory.GetCalculation reads this to set IsCrossTab for Cross and IsRow for Flat;
    ''' IsColumn is left False in both cases.
    ''' </summary>
    Public Enum eCalculationStructure
        Flat = 0
        Cross = 1
    End Enum

    ''' <summary>The computing part of a calculation, then the parts that give the totals its percentages are taken in.</summary>
    Public Enum eSubCalculationIndex
        ''' <summary>
        ''' The values double as positions in the three-slot list that Calculation keeps, so CALC is
        ''' slot 0, TotalIn slot 1 and TotalIn2 slot 2; a value outside 0 to 2 makes the indexer
        ''' throw.
        ''' </summary>
        CALC = 0
        TotalIn = 1
        TotalIn2 = 2
    End Enum

    Public Enum eRankingOrientation
        horizontal = 0
        vertical = 1
    End Enum

    Public Enum eConditionalFormattingType
        Between = 0
        NotBetween = 1
        Equal = 2
        NotEqual = 3
        Greater = 4
        Lower = 5
        GreaterOrEqual = 6
        LowerOrEqual = 7
    End Enum

    Public Enum eConditionalFormattingExtentTo
        Cell = 0
        Row = 1
        Column = 2
    End Enum

    ''' <summary>The level, sub-population, weighting and universe a sub-calculation is computed on.</summary>
    <Serializable> Public Class CalculationProperties
        ''' <summary>
        ''' -10 marks an id that has not been set; all four stay -10 until FromKey or a caller
        ''' assigns them.
        ''' </summary>
        Public LevelId As Integer = -10, SubPopulationId As Integer = -10, WeightingId As Integer = -10, UniverseId As Integer = -10

        ''' <summary>
        ''' Overwrites all four ids with those that ItemPropertiesFactory reads from the key, so
        ''' values set before are lost.
        ''' </summary>
        Public Sub FromKey(ByVal key As String)
            Dim properties As ItemProperties = ItemPropertiesFactory.FromKey(key)
            LevelId = properties.LevelId : SubPopulationId = properties.SubPopulationId : WeightingId = properties.WeightingId : UniverseId = properties.UniverseId
        End Sub

        ''' <summary>
        ''' Joins the ids with semicolons in the order level, sub-population, weighting, universe;
        ''' the defaults give -10;-10;-10;-10, and 2, 5, -1, 3 gives 2;5;-1;3.
        ''' </summary>
        Public Function ToKey() As String
            Return String.Join(";", LevelId, SubPopulationId, WeightingId, UniverseId)
        End Function
    End Class

    <Serializable> Public Class SubCalculation
        Public Property CalculationCode As Integer
        Public Property Properties As New CalculationProperties()
    End Class

    <Serializable> Public Class RankingOptions
        Public Property IsActivate As Boolean
        Public Property Orientation As eRankingOrientation
        Public Property IsAscending As Boolean
        Public Property SignificantDigit As Integer
    End Class

    <Serializable> Public Class ItemFormatting
        Implements IItemFormatting
        Public Property isBold As Boolean Implements IItemFormatting.isBold
        Public Property isItalic As Boolean Implements IItemFormatting.isItalic
        Public Property isUnderline As Boolean Implements IItemFormatting.isUnderline
        Public Property HexaForeColor As String = "#000000" Implements IItemFormatting.HexaForeColor
        Public Property HexaBackColor As String = "#ffffff" Implements IItemFormatting.HexaBackColor
    End Class

    Public Interface IConditionalFormatting
        Property ConditionType As eConditionalFormattingType
        Property ValueA As Double
        Property ValueB As Double
        Property ExtentTo As eConditionalFormattingExtentTo
        Property IsCrossTab As Boolean
        Property IsTotalRow As Boolean
        Property IsTotalColumn As Boolean
        ReadOnly Property Formatting As IItemFormatting
    End Interface

    <Serializable> Public Class ConditionalFormatting
        Implements IConditionalFormatting
        Public Property ConditionType As eConditionalFormattingType Implements IConditionalFormatting.ConditionType
        Public Property ValueA As Double Implements IConditionalFormatting.ValueA
        Public Property ValueB As Double Implements IConditionalFormatting.ValueB
        Public Property ExtentTo As eConditionalFormattingExtentTo Implements IConditionalFormatting.ExtentTo
        ''' <summary>
        ''' A new rule applies to cross-tab cells by default, and both total flags start False.
        ''' </summary>
        Public Property IsCrossTab As Boolean = True Implements IConditionalFormatting.IsCrossTab
        Public Property IsTotalRow As Boolean Implements IConditionalFormatting.IsTotalRow
        Public Property IsTotalColumn As Boolean Implements IConditionalFormatting.IsTotalColumn
        ''' <summary>
        ''' The formatting object is created with the rule and cannot be replaced, only changed
        ''' through its own properties.
        ''' </summary>
        Public ReadOnly Property Formatting As IItemFormatting = New ItemFormatting() Implements IConditionalFormatting.Formatting
    End Class

    Public Interface IConditionalFormattingCollection
        Inherits IEnumerable(Of IConditionalFormatting)
        Sub Clear()
        Sub Add(ByVal item As IConditionalFormatting)
    End Interface

    <Serializable> Public Class ConditionalFormattingCollection
        Inherits List(Of IConditionalFormatting)
        Implements IConditionalFormattingCollection
        ''' <summary>
        ''' The interface members are implemented privately under other names, so Clear and Add here
        ''' reach List's own methods instead of calling themselves; calls through
        ''' IConditionalFormattingCollection end in the same List operations.
        ''' </summary>
        Private Sub ClearAll() Implements IConditionalFormattingCollection.Clear
            Clear()
        End Sub
        Private Sub AddOne(ByVal item As IConditionalFormatting) Implements IConditionalFormattingCollection.Add
            Add(item)
        End Sub
    End Class

    Public Interface ICalculation
        Inherits IExtendedListItem
        Property Name As String
        Property IsCrossTab As Boolean
        Property IsRow As Boolean
        Property IsColumn As Boolean
        Property IsTotalImplicit As Boolean
        Property IsHidden As Boolean
        Property IsSelected As Boolean
        Property Script As String
        ReadOnly Property AdvancedOptions As Hashtable
        ReadOnly Property RankingOptions As RankingOptions
        ReadOnly Property ConditionalFormattings As IConditionalFormattingCollection
        Default ReadOnly Property Item(ByVal index As eSubCalculationIndex) As SubCalculation
        Function GetCalculationType() As eCalculationType
    End Interface

    <Serializable> Public Class Calculation
        Implements ICalculation
        ''' <summary>
        ''' Three slots, one per eSubCalculationIndex value, are created up front so the indexer
        ''' only reads and never has to add.
        ''' </summary>
        Private ReadOnly _items As New List(Of SubCalculation) From {New SubCalculation(), New SubCalculation(), New SubCalculation()}
        Private ReadOnly _type As eCalculationType

        ''' <summary>
        ''' Only the CALC slot gets the code; the TotalIn and TotalIn2 slots keep code 0 and ids of
        ''' -10 until set through the indexer.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal code As Integer, ByVal type As eCalculationType)
            Me.Name = name
            _type = type
            _items(eSubCalculationIndex.CALC).CalculationCode = code
        End Sub

        ''' <summary>
        ''' A 32-digit hexadecimal GUID without hyphens, made once per instance; collections find
        ''' and replace calculations by it, so two calculations built with the same name and code
        ''' still differ.
        ''' </summary>
        Public ReadOnly Property UniqueIdentifier As String = Guid.NewGuid().ToString("N") Implements ICalculation.UniqueIdentifier
        Public Property Name As String Implements ICalculation.Name
        Public Property IsCrossTab As Boolean = True Implements ICalculation.IsCrossTab
        Public Property IsRow As Boolean Implements ICalculation.IsRow
        Public Property IsColumn As Boolean Implements ICalculation.IsColumn
        Public Property IsTotalImplicit As Boolean = True Implements ICalculation.IsTotalImplicit
        Public Property IsHidden As Boolean Implements ICalculation.IsHidden
        Public Property IsSelected As Boolean Implements ICalculation.IsSelected
        Public Property Script As String = "" Implements ICalculation.Script
        Public ReadOnly Property AdvancedOptions As New Hashtable() Implements ICalculation.AdvancedOptions
        Public ReadOnly Property RankingOptions As New RankingOptions() Implements ICalculation.RankingOptions
        Public ReadOnly Property ConditionalFormattings As IConditionalFormattingCollection = New ConditionalFormattingCollection() Implements ICalculation.ConditionalFormattings

        ''' <summary>
        ''' Returns the slot object itself, so a caller changes a sub-calculation in place, e.g.
        ''' calc(eSubCalculationIndex.TotalIn).CalculationCode = 9.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As eSubCalculationIndex) As SubCalculation Implements ICalculation.Item
            Get
                Return _items(index)
            End Get
        End Property

        Public Function GetCalculationType() As eCalculationType Implements ICalculation.GetCalculationType
            Return _type
        End Function
    End Class

    Public Interface ICalculationCollection
        Inherits IBasicList(Of ICalculation), IExtendedList(Of ICalculation, ICalculationCollection)
    End Interface

    <Serializable> Public Class CalculationCollection
        Inherits List(Of ICalculation)
        Implements ICalculationCollection

        ''' <summary>
        ''' Private explicit implementations route IBasicList's Count and Item to List's own
        ''' members, which stay the public ones.
        ''' </summary>
        Private ReadOnly Property CountOf As Integer Implements IBasicList(Of ICalculation).Count
            Get
                Return Count
            End Get
        End Property

        Private ReadOnly Property ItemAt(ByVal index As Integer) As ICalculation Implements IBasicList(Of ICalculation).Item
            Get
                Return Me(index)
            End Get
        End Property

        ''' <summary>
        ''' Returns the first calculation whose identifier equals key, or Nothing when none does.
        ''' </summary>
        Public Function GetFromUniqueIdentifier(ByVal key As String) As ICalculation Implements IExtendedList(Of ICalculation, ICalculationCollection).GetFromUniqueIdentifier
            Return Find(Function(c) c.UniqueIdentifier = key)
        End Function

        ''' <summary>
        ''' IndexOf uses Equals, which for Calculation compares references, so before must be the
        ''' very object in the list; when it is not found, Nothing included, item goes to the end.
        ''' With [A, B], Insert(B, X) gives [A, X, B] and Insert(Z, X) gives [A, B, X].
        ''' </summary>
        Public Overloads Sub Insert(ByVal before As ICalculation, ByVal item As ICalculation) Implements IExtendedList(Of ICalculation, ICalculationCollection).Insert
            Dim index As Integer = IndexOf(before)
            Insert(If(index < 0, Count, index), item)
        End Sub

        ''' <summary>Replaces the item of the same UniqueIdentifier; adds it when none has it.</summary>
        Public Sub Update(ByVal item As ICalculation) Implements IExtendedList(Of ICalculation, ICalculationCollection).Update
            ' Only the first match is replaced, so a duplicate identifier further on stays as it
            ' was.
            Dim index As Integer = FindIndex(Function(c) c.UniqueIdentifier = item.UniqueIdentifier)
            If index >= 0 Then Me(index) = item Else Add(item)
        End Sub
    End Class

    Public Class CalculationFactory

        ''' <summary>The standard calculations, named by the captions of their translation keys (the key when none).</summary>
        Public Shared Function GetStandardCollection() As ICalculationCollection
            ' Every call builds new Calculation objects with new identifiers, so the lists from
            ' two calls never share items.
            Dim list As New CalculationCollection()
            Dim captions As Translation = AppContext.GetTranslation()
            ' Each space-separated entry is key:code:type and is split at the colons into three
            ' parts, so calcMean:5:1 becomes code 5 of type eNumeric. Position follows this text,
            ' not the code, so calcTotalIn (code 9) comes fifth.
            For Each c As String() In "calcCount:1:0 calcColumnPercent:2:0 calcRowPercent:3:0 calcTotalPercent:4:0 calcTotalIn:9:0 calcMean:5:1 calcStdDev:6:1 calcMin:7:1 calcMax:8:1".Split(" "c).Select(Function(x) x.Split(":"c))
                ' VB string equality treats Nothing as empty, so a missing caption and an empty
                ' one both fall back to the key itself.
                list.Add(New Calculation(If(captions(c(0)) = "", c(0), captions(c(0))), CInt(c(1)), CType(CInt(c(2)), eCalculationType)))
            Next
            Return list
        End Function

        ''' <summary>What a new profile computes: counts and column percentages.</summary>
        Public Shared Function GetDefaultCollection() As ICalculationCollection
            Dim list As New CalculationCollection()
            ' Relies on the order of GetStandardCollection, whose first two entries are count
            ' (code 1) and column percentage (code 2); the whole standard list, captions included,
            ' is built only to keep those two.
            list.AddRange(GetStandardCollection().Take(2))
            Return list
        End Function

        ''' <summary>A new count; a cross calculation is computed in the cells, a flat one in the totals.</summary>
        Public Shared Function GetCalculation(ByVal [structure] As eCalculationStructure) As ICalculation
            ' Code 1 with an empty name is a count; Cross gives IsCrossTab True and IsRow False,
            ' Flat the reverse.
            Return New Calculation("", 1, eCalculationType.eQualitative) With {.IsCrossTab = ([structure] = eCalculationStructure.Cross), .IsRow = ([structure] = eCalculationStructure.Flat)}
        End Function

        Public Shared Function GetConditionalFormatting() As IConditionalFormatting
            Return New ConditionalFormatting()
        End Function
    End Class

    Public Class CalculationTransformerFactory
        Private Class Transformer
            Implements IObjectCollectionTransformer(Of ICalculation, ICalculationCollection)

            ''' <summary>&lt;Calculations&gt;&lt;c k n code t ct r c imp h/&gt;...</summary>
            Public Function GetXml(ByVal collection As ICalculationCollection) As String Implements IObjectCollectionTransformer(Of ICalculation, ICalculationCollection).GetXml
                ' Writes one c element per calculation under a Calculations root, so an empty
                ' collection yields the root alone.
                Dim doc As New Xml.XmlDocument()
                doc.AppendChild(doc.CreateElement("Calculations"))
                For Each c As ICalculation In collection
                    Dim e As Xml.XmlElement = doc.CreateElement("c")
                    ' CStr writes the booleans as True or False and the type as its number, 0 or
                    ' 1; only the CALC slot's code goes out, not the TotalIn slots, the Script or
                    ' the options.
                    Dim values As String() = {c.UniqueIdentifier, c.Name, CStr(c(eSubCalculationIndex.CALC).CalculationCode), CStr(CInt(c.GetCalculationType())), CStr(c.IsCrossTab), CStr(c.IsRow), CStr(c.IsColumn), CStr(c.IsTotalImplicit), CStr(c.IsHidden)}
                    For Each name As String In "k n code t ct r c imp h".Split(" "c)
                        ' Attributes.Count, read before each SetAttribute, is the number already
                        ' written, so the n-th name takes values(n); this holds only while the
                        ' nine names stay distinct, since setting an existing name would not raise
                        ' the count.
                        e.SetAttribute(name, values(e.Attributes.Count))
                    Next
                    doc.DocumentElement.AppendChild(e)
                Next
                Return doc.OuterXml
            End Function
        End Class

        ''' <summary>
        ''' Transformer is private, so callers get Object and must cast it to
        ''' IObjectCollectionTransformer(Of ICalculation, ICalculationCollection).
        ''' </summary>
        Public Shared Function GetTransformer() As Object
            Return New Transformer()
        End Function
    End Class

End Namespace
