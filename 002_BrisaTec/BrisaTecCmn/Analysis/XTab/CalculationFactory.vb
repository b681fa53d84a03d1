Imports SyvonixSurvey
Imports SyvonixUsers

Namespace Analysis.XTab

    Public Enum eCalculationType
        eQualitative = 0
        eNumeric = 1
    End Enum

    Public Enum eSubCalculationIndex
        CALC = 0
    End Enum

    ''' <summary>The part of a calculation that computes: its code and its level/sub-population/weighting/universe.</summary>
    Public Class SubCalculation
        Public Property CalculationCode As Integer
        Public Property Properties As New ItemProperties()
    End Class

    Public Class RankingOptions
        Public Property IsActivate As Boolean
    End Class

    Public Interface ICalculation
        ReadOnly Property UniqueIdentifier As String
        ReadOnly Property Name As String
        ReadOnly Property IsCrossTab As Boolean
        ReadOnly Property IsRow As Boolean
        ReadOnly Property IsColumn As Boolean
        ReadOnly Property IsTotalImplicit As Boolean
        ReadOnly Property IsHidden As Boolean
        ReadOnly Property RankingOptions As RankingOptions
        ReadOnly Property ConditionalFormattings As IList
        Default ReadOnly Property Item(ByVal index As Integer) As SubCalculation
        Function GetCalculationType() As eCalculationType
    End Interface

    Public Interface ICalculationCollection
        Inherits IEnumerable(Of ICalculation)
    End Interface

    Public Class Calculation
        Implements ICalculation
        Private ReadOnly _items As New List(Of SubCalculation)
        Private ReadOnly _type As eCalculationType

        Public Sub New(ByVal name As String, ByVal code As Integer, ByVal type As eCalculationType)
            Me.Name = name
            _type = type
            _items.Add(New SubCalculation With {.CalculationCode = code})
        End Sub

        Public ReadOnly Property UniqueIdentifier As String = Guid.NewGuid().ToString("N") Implements ICalculation.UniqueIdentifier
        Public ReadOnly Property Name As String Implements ICalculation.Name
        Public Property IsCrossTab As Boolean = True Implements ICalculation.IsCrossTab
        Public Property IsRow As Boolean Implements ICalculation.IsRow
        Public Property IsColumn As Boolean Implements ICalculation.IsColumn
        Public Property IsTotalImplicit As Boolean Implements ICalculation.IsTotalImplicit
        Public Property IsHidden As Boolean Implements ICalculation.IsHidden
        Public ReadOnly Property RankingOptions As New RankingOptions() Implements ICalculation.RankingOptions
        Public ReadOnly Property ConditionalFormattings As IList = New ArrayList() Implements ICalculation.ConditionalFormattings

        Default Public ReadOnly Property Item(ByVal index As Integer) As SubCalculation Implements ICalculation.Item
            Get
                Return _items(index)
            End Get
        End Property

        Public Function GetCalculationType() As eCalculationType Implements ICalculation.GetCalculationType
            Return _type
        End Function
    End Class

    Public Class CalculationFactory
        Private Class CalculationCollection
            Inherits List(Of ICalculation)
            Implements ICalculationCollection
        End Class

        ''' <summary>The standard calculations (names are translation keys).</summary>
        Public Shared Function GetStandardCollection() As ICalculationCollection
            Dim list As New CalculationCollection()
            For Each c As String() In "calcCount:1:0 calcColumnPercent:2:0 calcRowPercent:3:0 calcTotalPercent:4:0 calcTotalIn:9:0 calcMean:5:1 calcStdDev:6:1 calcMin:7:1 calcMax:8:1".Split(" "c).Select(Function(x) x.Split(":"c))
                list.Add(New Calculation(c(0), CInt(c(1)), CType(CInt(c(2)), eCalculationType)))
            Next
            Return list
        End Function
    End Class

    ''' <summary>Saved cross-tab settings; none are stored by this library.</summary>
    Public Interface IXTabSettings
        ReadOnly Property Id As Integer
        ReadOnly Property Name As String
        ReadOnly Property ApplyTo As Integer
        ReadOnly Property CreatedBy As Integer
    End Interface

    Public Interface IXTabSettingsCollection
        Inherits IEnumerable(Of IXTabSettings)
    End Interface

    Public Class XTabSettingsFactory
        Private Class XTabSettingsCollection
            Inherits List(Of IXTabSettings)
            Implements IXTabSettingsCollection
        End Class

        Public Shared Function GetCollection(ByVal user As User) As IXTabSettingsCollection
            Return New XTabSettingsCollection()
        End Function

        Public Shared Function GetCollection(ByVal group As Group) As IXTabSettingsCollection
            Return New XTabSettingsCollection()
        End Function
    End Class

End Namespace
