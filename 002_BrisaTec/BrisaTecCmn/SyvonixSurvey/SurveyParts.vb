Namespace SyvonixSurvey

    Friend Class SurveyDataSource
        Implements ISurveyDataSource
        Public Property Id As Integer Implements ISurveyDataSource.Id
        Public Property Path As String Implements ISurveyDataSource.Path
        Public Property Type As eDataSourceType Implements ISurveyDataSource.Type
        Public ReadOnly Property Name As String Implements ISurveyDataSource.Name
            Get
                ' Turning backslashes into slashes lets either separator split the path on any
                ' platform. Example: "data\w1\s.sav" gives "s.sav". Path must not be Nothing, or
                ' the Replace call throws.
                Return IO.Path.GetFileName(Path.Replace("\", "/"))
            End Get
        End Property
    End Class

    Friend Class SurveyLanguage
        Implements ISurveyLanguage
        Public Property Id As Integer Implements ISurveyLanguage.Id
        Public Property Name As String Implements ISurveyLanguage.Name
        Public Property Visible As Boolean Implements ISurveyLanguage.Visible
    End Class

    Friend Class SurveyLanguageCollection
        Inherits List(Of ISurveyLanguage)
        Implements ISurveyLanguageCollection
        Public Function GetById(ByVal id As Integer) As ISurveyLanguage Implements ISurveyLanguageCollection.GetById
            ' The first language with that id; Nothing when there is none.
            Return Me.FirstOrDefault(Function(l) l.Id = id)
        End Function
    End Class

    Friend Class SurveyCollection
        Inherits SyvonixCommon.BasicList(Of ISurvey)
        Implements ISurveyCollection
    End Class

    Friend Class SurveyState
        Implements ISurveyState
        Public Property State As eSurveyGlobalState Implements ISurveyState.State
        Public ReadOnly Property InversionProgress As Integer Implements ISurveyState.InversionProgress
            Get
                ' Only two values are possible: 100 once the state is eLoaded, and 0 for every
                ' other state.
                Return If(State = eSurveyGlobalState.eLoaded, 100, 0)
            End Get
        End Property
    End Class

    Friend Class SurveysEquivalenceMap
        Implements ISurveysEquivalenceMap
        Public Property SourceSurveyId As Integer Implements ISurveysEquivalenceMap.SourceSurveyId
        Public Property TargetSurveyId As Integer Implements ISurveysEquivalenceMap.TargetSurveyId
        ''' <summary>
        ''' Set by SurveyFactory.GetEquivalenceMap. It must be set before GetEquivalent is called,
        ''' because that method reads its questions.
        ''' </summary>
        Public Target As ISurvey
        Public Function GetEquivalent(ByVal shortcut As String) As IQuestion Implements ISurveysEquivalenceMap.GetEquivalent
            ' The first target question whose Shortcut equals the given one; Nothing when none
            ' matches.
            Return Target.Questions.FirstOrDefault(Function(q) q.Shortcut = shortcut)
        End Function
    End Class

End Namespace
