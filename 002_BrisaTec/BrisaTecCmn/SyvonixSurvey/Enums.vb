Namespace SyvonixSurvey

    ''' <summary>How a question is captioned in the tree and in the profiles.</summary>
    Public Enum eCaptionType
        eShortCaption = 0
        eQuestionShortcut = 1
        eLongCaption = 2
    End Enum

    Public Enum eDataStorageType
        eQesFiles = 0
        eODBC = 1
        eODBC_Native = 2
    End Enum

    Public Enum eSurveyGlobalState
        eNotLoaded = 0
        eLoadingInProgress = 1
        eLoaded = 2
        eLoadingInError = 3
        eToBeDeleted = 4
    End Enum

    Public Enum eDataSourceType
        eQes = 0
        eQew = 1
        eQem = 2
        ePkd = 3
        Path = 4
        VistaDB = 5
    End Enum

    ''' <summary>The data storage a reload task inverts the survey into.</summary>
    Public Enum eInversionType
        QES = 0
        SQL = 4
    End Enum

    ''' <summary>The types of the data file's questions.</summary>
    Public Enum eQuestionType
        [Single] = 0
        Multiple = 1
        Numeric = 2
        Open = 3
    End Enum

    Public Enum eFiltredQuestionsMode
        Include = 0
        Exclude = 1
    End Enum

End Namespace
