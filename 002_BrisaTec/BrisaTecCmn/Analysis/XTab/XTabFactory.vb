Imports System.Runtime.Serialization.Formatters.Binary
Imports SyvonixCommon
Imports SyvonixSurvey

Namespace Analysis.XTab

    ''' <summary>A response of an axis: the interviews that gave Value (NaN: any value), or those that its Script selects.</summary>
    <Serializable> Public Class XTabResponse
        Public Caption As String
        ''' <summary>
        ''' Value stays 0 for responses of calculated questions, which are picked by Script instead.
        ''' </summary>
        Public Value As Double
        Public Script As String = ""
    End Class

    <Serializable> Public Class XTabQuestion
        Public Shortcut, Caption As String
        ''' <summary>
        ''' A question with no responses is dropped from the axes by GetDefinitionFromWebCache.
        ''' </summary>
        Public Responses As New List(Of XTabResponse)
    End Class

    Public Interface IXTabDefinition
        ReadOnly Property SurveyId As Integer
        ReadOnly Property Rows As List(Of XTabQuestion)
        ReadOnly Property Columns As List(Of XTabQuestion)
        ReadOnly Property Calculations As List(Of ICalculation)
        Property MergeOptions As IMergeOptions
        Property SubPopulationId As Integer
        Property WeightingId As Integer
    End Interface

    <Serializable> Public Class XTabDefinition
        Implements IXTabDefinition
        Public Property SurveyId As Integer Implements IXTabDefinition.SurveyId
        Public ReadOnly Property Rows As New List(Of XTabQuestion) Implements IXTabDefinition.Rows
        Public ReadOnly Property Columns As New List(Of XTabQuestion) Implements IXTabDefinition.Columns
        Public ReadOnly Property Calculations As New List(Of ICalculation) Implements IXTabDefinition.Calculations
        Public Property MergeOptions As IMergeOptions = New MergeOptions() Implements IXTabDefinition.MergeOptions
        ''' <summary>
        ''' -1 until GetDefinitionFromWebCache copies the user's survey settings; it stays -1 when
        ''' AppContext has no user.
        ''' </summary>
        Public Property SubPopulationId As Integer = -1 Implements IXTabDefinition.SubPopulationId
        Public Property WeightingId As Integer = -1 Implements IXTabDefinition.WeightingId
    End Class

    Public Enum eXTabResultType
        e_XTabListing = 0
        e_XTabChart = 1
    End Enum

    Public Interface IXTabResultContext
        ReadOnly Property CurrentPage As Integer
        ReadOnly Property Title As String
    End Interface

    <Serializable> Public Class XTabResultContext
        Implements IXTabResultContext
        Public Property CurrentPage As Integer Implements IXTabResultContext.CurrentPage
        Public Property Title As String Implements IXTabResultContext.Title
    End Class

    ''' <summary>A page of results (a table or a chart).</summary>
    Public Interface IXTabResultPage
        ReadOnly Property Type As eXTabResultType
        ReadOnly Property Context As IXTabResultContext
        ReadOnly Property Output As String
        Function GenerateOutputs() As Boolean
    End Interface

    Public Interface IXTabResults
        Inherits IBasicList(Of IXTabResultPage)
        ReadOnly Property InputKey As String
        ReadOnly Property OutputKey As String
        Property Name As String
    End Interface

    Public Interface IXTab
        ReadOnly Property Results As IXTabResults
        ReadOnly Property LastException As Exception
        Function Execute() As Boolean
    End Interface

    <Serializable> Public Class XTabResults
        Inherits List(Of IXTabResultPage)
        Implements IXTabResults

        Private ReadOnly Property CountOf As Integer Implements IBasicList(Of IXTabResultPage).Count
            Get
                Return Count
            End Get
        End Property

        Private ReadOnly Property ItemAt(ByVal index As Integer) As IXTabResultPage Implements IBasicList(Of IXTabResultPage).Item
            Get
                Return Me(index)
            End Get
        End Property
        ''' <summary>
        ''' A new GUID for each result set; Execute stores the set under it and GetResults looks it
        ''' up by it.
        ''' </summary>
        Public ReadOnly Property InputKey As String = Guid.NewGuid().ToString("N") Implements IXTabResults.InputKey
        Public Property Name As String = "" Implements IXTabResults.Name

        ''' <summary>
        ''' The same key as InputKey, so either one finds the results in the cache.
        ''' </summary>
        Public ReadOnly Property OutputKey As String Implements IXTabResults.OutputKey
            Get
                Return InputKey
            End Get
        End Property
    End Class

    Friend Class XTab
        Implements IXTab
        Private ReadOnly _definition As IXTabDefinition
        Public Property Results As IXTabResults Implements IXTab.Results
        Public Property LastException As Exception Implements IXTab.LastException

        Public Sub New(ByVal definition As IXTabDefinition)
            _definition = definition
        End Sub

        ''' <summary>Computes the tables on the analysis engine and keeps them for GetResults.</summary>
        Public Function Execute() As Boolean Implements IXTab.Execute
            Try
                ' If Compute throws, Results keeps its earlier value, the exception goes to
                ' LastException and the call returns False. LastException is not cleared on
                ' success, so it can still hold an older failure.
                Results = XTabEngine.Compute(_definition)
                ' Cache is one dictionary shared by every XTab in the process, so this write and
                ' the reads in GetResults lock on it.
                SyncLock XTabFactory.Cache
                    XTabFactory.Cache(Results.InputKey) = Results
                End SyncLock
                Return True
            Catch ex As Exception
                LastException = ex
                Return False
            End Try
        End Function
    End Class

    Public Class XTabFactory
        ''' <summary>
        ''' Maps InputKey to result sets for the whole process; Execute adds entries and GetResults
        ''' reads them.
        ''' </summary>
        Friend Shared ReadOnly Cache As New Dictionary(Of String, IXTabResults)

        ''' <summary>The questions of the row and column panels crossed with the calculations and options of the session, on the user's sub-population and weighting.</summary>
        Public Shared Function GetDefinitionFromWebCache() As IXTabDefinition
            Dim survey As ISurvey = AppContext.GetSurvey()
            Dim rows As IEnumerable = TryCast(WebCache.GetValue("TvwRow"), IEnumerable)
            Dim cols As IEnumerable = TryCast(WebCache.GetValue("TvwCol"), IEnumerable)
            ' Returns Nothing when there is no current survey or when either panel is missing or
            ' not enumerable.
            If survey Is Nothing OrElse rows Is Nothing OrElse cols Is Nothing Then Return Nothing
            Dim definition As New XTabDefinition With {.SurveyId = survey.Id}
            If AppContext.GetUser() IsNot Nothing Then
                Dim settings As ISurveySettings = SurveySettingsFactory.GetByUser(survey.Id, AppContext.GetUser())
                definition.SubPopulationId = settings.SubPopulationId
                definition.WeightingId = settings.WeightingId
            End If
            ' A cached value of another type is ignored, and the definition keeps new default
            ' options.
            If TypeOf WebCache.GetValue("MergeOptions") Is IMergeOptions Then definition.MergeOptions = CType(WebCache.GetValue("MergeOptions"), IMergeOptions)
            ' Without a cached calculation collection the defaults, count and column percentage,
            ' are used; cached calculations are added by reference, so later changes to them show
            ' in this definition.
            definition.Calculations.AddRange(If(TryCast(WebCache.GetValue("Calculations"), ICalculationCollection), CalculationFactory.GetDefaultCollection()))
            ' Questions that GetQuestion leaves with no responses are dropped from both axes; a
            ' numeric question with none has already been given a catch-all response, so it stays.
            definition.Rows.AddRange(rows.Cast(Of Object)().Select(AddressOf GetQuestion).Where(Function(q) q.Responses.Count > 0))
            definition.Columns.AddRange(cols.Cast(Of Object)().Select(AddressOf GetQuestion).Where(Function(q) q.Responses.Count > 0))
            Return definition
        End Function

        ''' <summary>A question of the survey, or a calculated question whose responses are scripts.</summary>
        Private Shared Function GetQuestion(ByVal item As Object) As XTabQuestion
            ' Calculated questions are checked first; any other item must be an IQuestion, or
            ' CType throws InvalidCastException.
            Dim calculated As ICalculatedQuestion = TryCast(item, ICalculatedQuestion)
            If calculated IsNot Nothing Then
                Dim result As New XTabQuestion With {.Shortcut = "", .Caption = calculated.Name}
                ' These responses keep Value 0 and are selected by their Script, and the question
                ' has an empty shortcut.
                result.Responses.AddRange(calculated.Responses.Select(Function(r) New XTabResponse With {.Caption = r.Caption, .Script = r.Script}))
                Return result
            End If
            Dim question As IQuestion = CType(item, IQuestion)
            ' Val takes the leading number of the value's text and gives 0 when there is none;
            ' appending an empty string turns a Nothing script into an empty one.
            Dim axis As New XTabQuestion With {.Shortcut = question.Shortcut, .Caption = question.Caption,
                .Responses = question.Responses.Select(Function(r) New XTabResponse With {.Caption = r.Caption, .Value = Val(r.Value), .Script = r.Script & ""}).ToList()}
            ' A numeric question with no listed responses gets one response captioned like the
            ' question, with Value NaN meaning any value, so it is not dropped.
            If question.Type = eQuestionType.Numeric AndAlso axis.Responses.Count = 0 Then axis.Responses.Add(New XTabResponse With {.Caption = question.Caption, .Value = Double.NaN})
            Return axis
        End Function

        ''' <summary>
        ''' Only builds the runner; nothing is computed until Execute is called on it.
        ''' </summary>
        Public Shared Function GetXTab(ByVal definition As IXTabDefinition) As IXTab
            Return New XTab(definition)
        End Function

        Public Shared Sub SaveDefinition(ByVal definition As IXTabDefinition, ByVal filePath As String)
            ' Writes only the definition to filePath; computed results stay in Cache.
            Call New SerializerBase(Of IXTabDefinition)().Serialize(definition, filePath)
        End Sub

        ''' <summary>The results of a run of this application, or Nothing.</summary>
        Public Shared Function GetResults(ByVal inputKey As String) As IXTabResults
            Dim results As IXTabResults = Nothing
            SyncLock Cache
                ' Appending an empty string turns a Nothing key into an empty one, because the
                ' dictionary rejects Nothing keys; TryGetValue leaves results Nothing when the key
                ' is unknown.
                Cache.TryGetValue(inputKey & "", results)
            End SyncLock
            Return results
        End Function
    End Class

End Namespace
