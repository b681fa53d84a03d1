' The least of SyvonixSurvey that the configuration pages call, until the survey part lands.
Namespace SyvonixSurvey

    Partial Public Class SurveyFactory
        Public Shared Function GetSurveyCount() As Integer
            Return GetCollection().Count
        End Function
    End Class

End Namespace
