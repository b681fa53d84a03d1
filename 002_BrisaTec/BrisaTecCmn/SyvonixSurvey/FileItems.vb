Imports SyvonixCommon
Imports SyvonixSurvey.Data

Namespace SyvonixSurvey

    Public Interface ILoopLevel
        ReadOnly Property Id As Integer
        ReadOnly Property Caption As String
    End Interface

    Public Interface IWave
        ReadOnly Property Id As Integer
        ReadOnly Property Name As String
        ReadOnly Property InterviewCount As Integer
    End Interface

    Public Interface IScenario
        ReadOnly Property Id As Integer
        ReadOnly Property Name As String
    End Interface

    Public Interface ILoopLevelCollection
        Inherits IBasicList(Of ILoopLevel)
    End Interface

    Public Interface IWaveCollection
        Inherits IBasicList(Of IWave)
    End Interface

    Public Interface IScenarioCollection
        Inherits IBasicList(Of IScenario)
    End Interface

    ''' <summary>A level, wave or scenario that the survey's data file defines.</summary>
    Friend Class FileItem
        Implements ILoopLevel, IWave, IScenario
        ''' <summary>
        ''' One FileItem stands for a level, a wave or a scenario, so Id and Name serve all three
        ''' interfaces; Name is what ILoopLevel calls Caption.
        ''' </summary>
        Public Property Id As Integer Implements ILoopLevel.Id, IWave.Id, IScenario.Id
        Public Property Name As String Implements ILoopLevel.Caption, IWave.Name, IScenario.Name
        ''' <summary>
        ''' Filled from CountOfWave for every item the constructor builds, whatever list it came
        ''' from, though only IWave exposes it.
        ''' </summary>
        Public Property InterviewCount As Integer Implements IWave.InterviewCount
    End Class

    ''' <summary>
    ''' The enumerators, Count and indexers below are implemented privately and explicitly, letting
    ''' one list of FileItem be returned as any of the three collection types.
    ''' </summary>
    Friend Class FileItemCollection
        Inherits BasicList(Of FileItem)
        Implements ILoopLevelCollection, IWaveCollection, IScenarioCollection

        ''' <summary>
        ''' The items function picks which list of the data file becomes the collection; an unknown
        ''' survey or one without data leaves the collection empty instead of failing.
        ''' </summary>
        Friend Sub New(ByVal surveyId As Integer, ByVal items As Func(Of SurveyDataFile, List(Of DataItem)))
            Dim survey As Survey = TryCast(SurveyFactory.GetSurvey(surveyId), Survey)
            If survey Is Nothing OrElse survey.Data() Is Nothing Then Return
            ' Each item's InterviewCount is looked up in the data by that item's own id.
            AddRange(items(survey.Data()).Select(Function(i) New FileItem With {.Id = i.Id, .Name = i.Name, .InterviewCount = survey.Data().CountOfWave(i.Id)}))
        End Sub

        Private Function Enumerate() As IEnumerator(Of ILoopLevel) Implements IEnumerable(Of ILoopLevel).GetEnumerator
            ' The FileItem array converts to IEnumerable of an interface that FileItem implements
            ' by array covariance; the same pattern serves waves and scenarios below.
            Return DirectCast(ToArray(), IEnumerable(Of ILoopLevel)).GetEnumerator()
        End Function
        Private Function EnumerateWaves() As IEnumerator(Of IWave) Implements IEnumerable(Of IWave).GetEnumerator
            Return DirectCast(ToArray(), IEnumerable(Of IWave)).GetEnumerator()
        End Function
        Private Function EnumerateScenarios() As IEnumerator(Of IScenario) Implements IEnumerable(Of IScenario).GetEnumerator
            Return DirectCast(ToArray(), IEnumerable(Of IScenario)).GetEnumerator()
        End Function
        ''' <summary>
        ''' A single Count backs the Count of all three list interfaces.
        ''' </summary>
        Private ReadOnly Property CountOf As Integer Implements IBasicList(Of ILoopLevel).Count, IBasicList(Of IWave).Count, IBasicList(Of IScenario).Count
            Get
                Return Count
            End Get
        End Property
        Private ReadOnly Property LevelAt(ByVal index As Integer) As ILoopLevel Implements IBasicList(Of ILoopLevel).Item
            Get
                ' Each indexer returns the FileItem itself, typed as the interface asked for.
                Return Me(index)
            End Get
        End Property
        Private ReadOnly Property WaveAt(ByVal index As Integer) As IWave Implements IBasicList(Of IWave).Item
            Get
                Return Me(index)
            End Get
        End Property
        Private ReadOnly Property ScenarioAt(ByVal index As Integer) As IScenario Implements IBasicList(Of IScenario).Item
            Get
                Return Me(index)
            End Get
        End Property
    End Class

    Public Class LoopLevelFactory
        Public Shared Function GetCollection(ByVal surveyId As Integer, ByVal languageId As Integer) As ILoopLevelCollection
            Return New FileItemCollection(surveyId, Function(d) d.Levels)
        End Function
    End Class

    Public Class WaveFactory
        Public Shared Function GetCollection(ByVal surveyId As Integer) As IWaveCollection
            Return New FileItemCollection(surveyId, Function(d) d.Waves)
        End Function

        ''' <summary>The waves that the settings allow (all when AllowedWaveIds is empty or not set).</summary>
        Public Shared Function GetCollection(ByVal settings As ISurveySettings) As IWaveCollection
            ' The data file's waves are read first, then narrowed by the allowed ids.
            Dim list As New FileItemCollection(settings.SurveyId, Function(d) d.Waves)
            ' Ids may be separated by semicolons or commas: "3;5,7" gives "3", "5" and "7".
            Dim allowed As String() = (settings.AllowedWaveIds & "").Split(";"c, ","c)
            ' Waves are compared by their id as text: with "3;5,7", wave 5 stays and wave 4 is
            ' removed.
            If settings.AllowedWaveIds <> "" AndAlso settings.AllowedWaveIds <> SurveySettings.NOT_SET.ToString() Then list.RemoveAll(Function(w) Not allowed.Contains(CStr(w.Id)))
            Return list
        End Function
    End Class

    Public Class ScenarioFactory
        Public Shared Function GetCollection(ByVal surveyId As Integer) As IScenarioCollection
            Return New FileItemCollection(surveyId, Function(d) d.Scenarios)
        End Function
    End Class

    ''' <summary>The hierarchy-level script of each user (AV_HierarchicalScripts).</summary>
    Public Class HierarchicalLevelFactory
        Public Shared Function GetLevelScript(ByVal userId As Integer) As String
            Dim found As DataRowCollection = Rows("SELECT Script FROM AV_HierarchicalScripts WHERE UserId=?", userId)
            ' A user without a row gets ""; otherwise the first row's script, with a database null
            ' also turned into "" by the concatenation.
            Return If(found.Count = 0, "", found(0)(0) & "")
        End Function

        Public Shared Sub SetLevelScript(ByVal userId As Integer, ByVal script As String)
            ' Deleting the user's rows before inserting leaves one row, so GetLevelScript reads
            ' the script written last.
            Run("DELETE FROM AV_HierarchicalScripts WHERE UserId=?", userId)
            Run("INSERT INTO AV_HierarchicalScripts (UserId,Script) VALUES (?,?)", userId, script)
        End Sub
    End Class

End Namespace
