' What the users workbook (csCompanyImportExport) reads of the surveys.
Namespace SyvonixSurvey

    Public Class QuestionFactory

        ''' <summary>The questions of the survey open in the user's context.</summary>
        Public Shared Function GetEntireQuestionsList(ByVal languageId As Integer) As IQuestionCollection
            Return SyvonixCommon.AppContext.GetSurvey().Questions
        End Function

        Public Shared Function GetEntireQuestionsList(ByVal surveyId As Integer, ByVal languageId As Integer) As IQuestionCollection
            Return SurveyFactory.GetSurvey(surveyId).Questions
        End Function

    End Class

    Partial Public Class SurveyFactory

        ''' <summary>The survey (not in the recycle bin) of that name, Nothing when none.</summary>
        Public Shared Function GetSurveyByName(ByVal name As String) As ISurvey
            Return GetCollection().FirstOrDefault(Function(s) s.Name = name)
        End Function

    End Class

End Namespace
