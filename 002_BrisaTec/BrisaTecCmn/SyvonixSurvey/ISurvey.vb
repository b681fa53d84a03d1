Namespace SyvonixSurvey

    ''' <summary>A survey: its stored options, its data sources and the structure read from its data file.</summary>
    Public Interface ISurvey
        ''' <summary>
        ''' Read-only, unlike Name and the options, so the id is not set through this interface.
        ''' </summary>
        ReadOnly Property Id As Integer
        Property Name As String
        Property Description As String
        ''' <summary>
        ''' Holds an eCaptionType for the survey itself, while ISurveySettings keeps these captions
        ''' as plain integers per group or user.
        ''' </summary>
        Property CaptionInTree As eCaptionType
        Property CaptionInProfile As eCaptionType
        Property IsShowDK As Boolean
        Property IsShowNA As Boolean
        Property SelectDKByDefault As Boolean
        Property SelectNAByDefault As Boolean
        Property ShowCompletedOnly As Boolean
        Property UseInvertData As Boolean
        Property DefaultLanguageId As Integer
        Property ServerId As Integer
        Property CCAServerId As Integer
        Property CCASurveyId As Integer
        Property DataStorageType As eDataStorageType
        ReadOnly Property DataSource As ISurveyDataSource
        ReadOnly Property LastException As Exception
        ReadOnly Property IsHierarchyFile As Boolean
        ReadOnly Property IsDeleted As Boolean
        ReadOnly Property Languages As ISurveyLanguageCollection
        ''' <summary>
        ''' QuestionFactory.GetQuestionByShortcut searches this list of the open survey for the
        ''' first question with an equal shortcut.
        ''' </summary>
        ReadOnly Property Questions As IQuestionCollection
        ''' <summary>
        ''' Returns State and InversionProgress together as one ISurveyState.
        ''' </summary>
        Function GetSurveyState() As ISurveyState
        Function Save() As Boolean
        Function Delete() As Boolean
        Function Reload() As Boolean
        Function ReloadData() As Boolean
        ''' <summary>
        ''' A source is added from a path and an eDataSourceType, the pair ISurveyDataSource
        ''' exposes, and removed by its Id.
        ''' </summary>
        Function AddDataSource(ByVal path As String, ByVal type As eDataSourceType) As Boolean
        Function RemoveDataSource(ByVal id As Integer) As Boolean
        Function SetDataSourcesOrder(ByVal ids As String) As Boolean
    End Interface

    Public Interface ISurveyCollection
        Inherits SyvonixCommon.IBasicList(Of ISurvey)
    End Interface

    ''' <summary>
    ''' State is one eSurveyGlobalState value, from not loaded through loaded or in error to marked
    ''' for deletion.
    ''' </summary>
    Public Interface ISurveyState
        ReadOnly Property State As eSurveyGlobalState
        ''' <summary>How much of the data is inverted into its storage (0-100): the stand-in data loads at once.</summary>
        ReadOnly Property InversionProgress As Integer
    End Interface

    Public Interface ISurveyDataSource
        ReadOnly Property Id As Integer
        ReadOnly Property Name As String
        ReadOnly Property Path As String
        ReadOnly Property Type As eDataSourceType
    End Interface

    ''' <summary>
    ''' Languages are looked up by Id through ISurveyLanguageCollection.GetById; Visible is kept per
    ''' language.
    ''' </summary>
    Public Interface ISurveyLanguage
        ReadOnly Property Id As Integer
        ReadOnly Property Name As String
        ReadOnly Property Visible As Boolean
    End Interface

    Public Interface ISurveyLanguageCollection
        Inherits IEnumerable(Of ISurveyLanguage)
        Function GetById(ByVal id As Integer) As ISurveyLanguage
    End Interface

    ''' <summary>The questions of two surveys that match by shortcut.</summary>
    Public Interface ISurveysEquivalenceMap
        ''' <summary>
        ''' Source and target identify the two surveys; a shortcut from the source is the lookup key
        ''' into the target.
        ''' </summary>
        ReadOnly Property SourceSurveyId As Integer
        ReadOnly Property TargetSurveyId As Integer
        Function GetEquivalent(ByVal shortcut As String) As IQuestion
    End Interface

End Namespace
