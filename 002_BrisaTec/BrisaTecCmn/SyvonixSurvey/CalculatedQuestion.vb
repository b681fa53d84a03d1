Imports SyvonixCommon
Imports SyvonixUsers

Namespace SyvonixSurvey

    ''' <summary>A question computed by a script from the survey's questions.</summary>
    Public Interface ICalculatedQuestion
        Inherits IScriptedObject
        ''' <summary>
        ''' Returns a CalculatedQuestion produced by the inherited Copy, passing on the script
        ''' adaptor and the portfolio report.
        ''' </summary>
        Function CopyTo(ByVal adaptor As SyvonixScripting.ISyvonixScriptAdapator, ByVal report As Analysis.UserData.IPortfolioReport) As ICalculatedQuestion
    End Interface

    Public Interface ICalculatedQuestionCollection
        Inherits IBasicList(Of ICalculatedQuestion)
    End Interface

    <Serializable> Friend Class CalculatedQuestion
        Inherits ScriptedItem
        Implements ICalculatedQuestion

        ''' <summary>
        ''' Table and Key feed DbItem's SQL: inserts, updates and deletes go to this table, and
        ''' LoadOne filters on this key column.
        ''' </summary>
        Protected Overrides ReadOnly Property Table As String = "AV_CalculatedQuestions"
        Protected Overrides ReadOnly Property Key As String = "CalculatedQuestionId"

        Public Function CopyTo(ByVal adaptor As SyvonixScripting.ISyvonixScriptAdapator, ByVal report As Analysis.UserData.IPortfolioReport) As ICalculatedQuestion Implements ICalculatedQuestion.CopyTo
            Return Copy(Of CalculatedQuestion)(adaptor, report)
        End Function
    End Class

    Friend Class CalculatedQuestionCollection
        Inherits BasicList(Of ICalculatedQuestion)
        Implements ICalculatedQuestionCollection
    End Class

    Public Class CalculatedQuestionFactory

        Public Shared Function GetCalculatedQuestion(ByVal id As Integer, ByVal flag As Boolean) As ICalculatedQuestion
            ' Id 0 yields a new item whose _id is 0, so its first Save inserts a row; an id with
            ' no row yields Nothing.
            Return If(id = 0, New CalculatedQuestion(), DbItem.LoadOne(Of CalculatedQuestion)(id))
        End Function

        Public Shared Function GetCollection(ByVal surveyId As Integer, ByVal user As User) As ICalculatedQuestionCollection
            Dim list As New CalculatedQuestionCollection()
            ' Rows must match both the survey and the user's own id, so the SAVE_LEVELS sharing
            ' filter is not applied here; DbItem.Load sorts them by Name.
            list.AddRange(DbItem.Load(Of CalculatedQuestion)("SurveyId=? AND UserId=?", surveyId, user.Id))
            Return list
        End Function

    End Class

End Namespace
