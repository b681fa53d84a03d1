Imports SyvonixCommon
Imports SyvonixUsers

Namespace SyvonixSurvey

    ''' <summary>A universe: the interviews that a script keeps.</summary>
    Public Interface IUniverse
        Inherits IScriptedObject
    End Interface

    Public Interface IUniverseCollection
        Inherits IBasicList(Of IUniverse)
    End Interface

    Friend Class Universe
        Inherits ScriptedItem
        Implements IUniverse

        ''' <summary>
        ''' Universes are read from AV_Universes, keyed by the UniverseId column.
        ''' </summary>
        Protected Overrides ReadOnly Property Table As String = "AV_Universes"
        Protected Overrides ReadOnly Property Key As String = "UniverseId"
    End Class

    Friend Class UniverseCollection
        Inherits BasicList(Of IUniverse)
        Implements IUniverseCollection
    End Class

    ''' <summary>(Name as the callers spell it.)</summary>
    Public Class UniverseFactoty

        ''' <summary>The universe; "All interviews" for an id below 1 or unknown.</summary>
        Public Shared Function GetUniverse(ByVal id As Integer) As IUniverse
            ' When LoadOne gives Nothing, the result is "All interviews" with SurveyId 0, which is
            ' tied to no survey.
            Return If(DbItem.LoadOne(Of Universe)(id), AllInterviews(0))
        End Function

        Public Shared Function GetCollection(ByVal surveyId As Integer, ByVal user As User) As IUniverseCollection
            Dim list As New UniverseCollection()
            ' "All interviews", with id -1, always comes first, ahead of the stored universes.
            ' user is not used.
            list.Add(AllInterviews(surveyId))
            list.AddRange(DbItem.Load(Of Universe)("SurveyId=?", surveyId))
            Return list
        End Function

        Public Shared Function GetCollection(ByVal surveyId As Integer, ByVal group As Group) As IUniverseCollection
            ' group is not used, so every group and every user gets the same list.
            Return GetCollection(surveyId, CType(Nothing, User))
        End Function

        Private Shared Function AllInterviews(ByVal surveyId As Integer) As Universe
            ' The name is the current translation of txtAllInterviews. This universe is built on
            ' each call and never stored.
            Dim all As New Universe() With {.Name = AppContext.GetTranslation()("txtAllInterviews"), .SurveyId = surveyId}
            ' Id -1 cannot be the key of a stored row, which sets this universe apart from loaded
            ' ones.
            all.SetId(-1)
            Return all
        End Function

    End Class

End Namespace
