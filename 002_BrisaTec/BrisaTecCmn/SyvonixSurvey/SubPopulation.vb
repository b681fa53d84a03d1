Imports SyvonixCommon
Imports SyvonixUsers

Namespace SyvonixSurvey

    ''' <summary>A scripted object of a survey that can be copied into another survey.</summary>
    Public Interface IScriptedObject
        Inherits ISurveyObject
        Property Script As String
    End Interface

    Public Interface ISubPopulation
        Inherits IScriptedObject
        Function CopyTo(ByVal adaptor As SyvonixScripting.ISyvonixScriptAdapator, ByVal report As Analysis.UserData.IPortfolioReport) As ISubPopulation
    End Interface

    Public Interface ISubPopulationCollection
        Inherits IBasicList(Of ISubPopulation)
    End Interface

    ''' <summary>A row with Name, SurveyId, UserId and Script.</summary>
    <Serializable> Public MustInherit Class ScriptedItem
        Inherits DbItem
        Implements IScriptedObject

        Public Property Script As String = "" Implements IScriptedObject.Script
        Public Property UserId As Integer

        Protected Overrides Function Values() As Dictionary(Of String, Object)
            Dim v As Dictionary(Of String, Object) = MyBase.Values()
            v("Script") = Script
            v("UserId") = UserId
            Return v
        End Function

        Friend Overrides Sub Fill(ByVal row As DataRow)
            MyBase.Fill(row)
            Script = row("Script") & ""
            UserId = ToInt(row("UserId"))
        End Sub

        ''' <summary>A saved copy in the adaptor's target survey, with the script adapted; the report tells how it went.</summary>
        Protected Function Copy(Of T As {ScriptedItem, New})(ByVal adaptor As SyvonixScripting.ISyvonixScriptAdapator, ByVal report As Analysis.UserData.IPortfolioReport) As T
            Dim item As New T() With {.Name = Name, .SurveyId = adaptor.Target.Id, .UserId = AppContext.GetUserId(), .Script = adaptor.Adapt(Script)}
            report.Add(Name & ": " & If(item.Save(), "imported", "not imported (" & item.LastException.Message & ")"))
            Return item
        End Function
    End Class

    Friend Class SubPopulation
        Inherits ScriptedItem
        Implements ISubPopulation

        Protected Overrides ReadOnly Property Table As String = "AV_Survey_SubPopulations"
        Protected Overrides ReadOnly Property Key As String = "SubPopulationId"

        Public Function CopyTo(ByVal adaptor As SyvonixScripting.ISyvonixScriptAdapator, ByVal report As Analysis.UserData.IPortfolioReport) As ISubPopulation Implements ISubPopulation.CopyTo
            Return Copy(Of SubPopulation)(adaptor, report)
        End Function
    End Class

    Friend Class SubPopulationCollection
        Inherits BasicList(Of ISubPopulation)
        Implements ISubPopulationCollection
    End Class

    Public Class SubPopulationFactory

        ''' <summary>A saved or temporary sub-population; Nothing for an id below 1, an unsaved one that bears an unknown id.</summary>
        Public Shared Function GetSubPopulation(ByVal id As Integer, ByVal flag As Boolean) As ISubPopulation
            SyncLock SubPopulation.Temporary
                If SubPopulation.Temporary.ContainsKey(id) Then Return SubPopulation.Temporary(id)
            End SyncLock
            Return DbItem.LoadOne(Of SubPopulation)(id, id > 0)
        End Function

        ''' <summary>"All interviews" (Id -1) then the sub-populations that the user sees by their save level.</summary>
        Public Shared Function GetCollection(ByVal surveyId As Integer, ByVal user As User, ByVal flag As Boolean) As ISubPopulationCollection
            Return Collection(surveyId, user.Id, user.GroupId)
        End Function

        ''' <summary>The same for every member of the group: those saved for the group, its company or all.</summary>
        Public Shared Function GetCollection(ByVal surveyId As Integer, ByVal group As Group, ByVal flag As Boolean) As ISubPopulationCollection
            Return Collection(surveyId, -1, group.Id)
        End Function

        Private Shared Function Collection(ByVal surveyId As Integer, ByVal userId As Integer, ByVal groupId As Integer) As ISubPopulationCollection
            Dim list As New SubPopulationCollection()
            Dim all As New SubPopulation() With {.Name = AppContext.GetTranslation()("txtAllInterviews"), .SurveyId = surveyId}
            all.SetId(-1)
            list.Add(all)
            list.AddRange(DbItem.Load(Of SubPopulation)("SurveyId=? AND " & DbItem.SAVE_LEVELS, surveyId, userId, groupId, groupId))
            Return list
        End Function

    End Class

End Namespace
