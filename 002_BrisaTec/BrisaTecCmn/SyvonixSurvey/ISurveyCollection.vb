Namespace SyvonixSurvey

    Public Interface ISurveyCollection
        Inherits IEnumerable(Of ISurvey)
    End Interface

End Namespace
