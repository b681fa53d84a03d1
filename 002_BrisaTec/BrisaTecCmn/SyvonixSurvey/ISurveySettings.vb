Namespace SyvonixSurvey

    ''' <summary>The settings of a survey for a group, or for a user (-9999: not set, the group's value holds).</summary>
    Public Interface ISurveySettings
        ''' <summary>
        ''' WaveFactory reads the waves of this survey's data file before filtering them by
        ''' AllowedWaveIds.
        ''' </summary>
        ReadOnly Property SurveyId As Integer
        ReadOnly Property GroupId As Integer
        ReadOnly Property UserSettings As ISurveySettings
        ReadOnly Property LastException As Exception
        Property IsOffLine As Integer
        Property LanguageId As Integer
        Property TabStyleId As Integer
        Property ChartTemplateId As Integer
        Property SubPopulationId As Integer
        Property AllInterviewsSubPopulationId As Integer
        Property UniverseId As Integer
        Property WeightingId As Integer
        Property LevelId As Integer
        Property SettingsId As Integer
        Property PackageId As Integer
        ''' <summary>
        ''' Integers here, while ISurvey holds the same captions as eCaptionType.
        ''' </summary>
        Property CaptionInTree As Integer
        Property CaptionInProfile As Integer
        Property AllowedWeightingIds As String
        ''' <summary>
        ''' WaveIds and AllowedWaveIds are separate strings; of the two, WaveFactory reads only
        ''' AllowedWaveIds.
        ''' </summary>
        Property WaveIds As String
        ''' <summary>
        ''' Ids separated by ";" or ","; WaveFactory keeps every wave when this is empty or equal to
        ''' the not-set value.
        ''' </summary>
        Property AllowedWaveIds As String
        Property Scenarios As String
        Property LoadingOptions As String
        Property FiltredQuestionsInRow As Integer
        Property FiltredQuestionsInColumn As Integer
        Property FiltredQuestionsInEdge As Integer
        ''' <summary>
        ''' Each axis pairs a filtered-questions value with an Include or Exclude mode.
        ''' </summary>
        Property FiltredQuestionsInRowMode As eFiltredQuestionsMode
        Property FiltredQuestionsInColMode As eFiltredQuestionsMode
        Property FiltredQuestionsInEdgeMode As eFiltredQuestionsMode
        Property DefaultQuestionsInRow As Integer
        Property DefaultQuestionsInColumn As Integer
        Property DefaultQuestionsInEdge As Integer
        Function Save() As Boolean
    End Interface

    ''' <summary>
    ''' ToXml turns the whole collection into one XML string.
    ''' </summary>
    Public Interface ISurveySettingsCollection
        Inherits IEnumerable(Of ISurveySettings)
        Function ToXml() As String
    End Interface

End Namespace
