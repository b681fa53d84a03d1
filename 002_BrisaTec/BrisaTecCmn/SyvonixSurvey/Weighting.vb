Imports SyvonixCommon
Imports SyvonixDAL
Imports SyvonixUsers

Namespace SyvonixSurvey

    Public Interface IWeighting
        Inherits ISurveyObject
        Property IdFromSurveyFile As Integer
    End Interface

    Public Interface IWeightingCollection
        Inherits IBasicList(Of IWeighting)
    End Interface

    ''' <summary>A weighting of the survey file taken into AV_Weightings.</summary>
    Friend Class Weighting
        Inherits DbItem
        Implements IWeighting

        ''' <summary>
        ''' Identifies the weighting inside the survey's data file. GetCollectionFromSurveyFile
        ''' copies it from each data-file weighting, and Values and Fill carry it to and from the
        ''' IdFromSurveyFile column.
        ''' </summary>
        Public Property IdFromSurveyFile As Integer Implements IWeighting.IdFromSurveyFile

        Protected Overrides ReadOnly Property Table As String = "AV_Weightings"
        Protected Overrides ReadOnly Property Key As String = "WeightingId"

        ''' <summary>
        ''' Extends the base class's column map, so a save writes IdFromSurveyFile together with the
        ''' columns DbItem already supplies.
        ''' </summary>
        Protected Overrides Function Values() As Dictionary(Of String, Object)
            Dim v As Dictionary(Of String, Object) = MyBase.Values()
            v("IdFromSurveyFile") = IdFromSurveyFile
            Return v
        End Function

        ''' <summary>
        ''' The base columns are read first. IdFromSurveyFile then goes through ToInt rather than a
        ''' direct cast.
        ''' </summary>
        Friend Overrides Sub Fill(ByVal row As DataRow)
            MyBase.Fill(row)
            IdFromSurveyFile = ToInt(row("IdFromSurveyFile"))
        End Sub
    End Class

    Friend Class WeightingCollection
        Inherits BasicList(Of IWeighting)
        Implements IWeightingCollection
    End Class

    Public Class WeightingFactory

        Public Shared Function GetWeighting() As IWeighting
            Return New Weighting()
        End Function

        Public Shared Function GetWeighting(ByVal id As Integer) As IWeighting
            Return DbItem.LoadOne(Of Weighting)(id, True)
        End Function

        ''' <summary>"No weighting" (Id -1) then the survey's weightings.</summary>
        Public Shared Function GetCollection(ByVal surveyId As Integer) As IWeightingCollection
            ' The "none" entry is built in memory and never loaded, and it is always placed first.
            Dim list As New WeightingCollection()
            list.Add(New Weighting() With {.Name = AppContext.GetTranslation()("optNone"), .SurveyId = surveyId})
            ' The cast at index 0 cannot fail because a Weighting was just added there. The Id of
            ' -1 lets callers tell this entry apart from stored rows.
            DirectCast(list(0), Weighting).SetId(-1)
            ' The survey's stored weightings follow, in the order Load returns them.
            list.AddRange(DbItem.Load(Of Weighting)("SurveyId=?", surveyId))
            Return list
        End Function

        ''' <summary>
        ''' The user argument is not used, so every user gets the same list.
        ''' </summary>
        Public Shared Function GetCollection(ByVal surveyId As Integer, ByVal user As User) As IWeightingCollection
            Return GetCollection(surveyId)
        End Function

        ''' <summary>The weightings that the survey's data file defines (not saved).</summary>
        Public Shared Function GetCollectionFromSurveyFile(ByVal surveyId As Integer) As IWeightingCollection
            Dim list As New WeightingCollection()
            ' TryCast gives Nothing when GetSurvey returns another ISurvey implementation. In that
            ' case, or when the survey has no data, the list stays empty.
            Dim survey As Survey = TryCast(SurveyFactory.GetSurvey(surveyId), Survey)
            If survey IsNot Nothing AndAlso survey.Data() IsNot Nothing Then
                ' Each item gets the data file's id and name but no Id of its own, so nothing here
                ' is stored until it is saved.
                list.AddRange(survey.Data().Weightings.Select(Function(w) New Weighting With {.IdFromSurveyFile = w.Id, .Name = w.Name, .SurveyId = surveyId}))
            End If
            Return list
        End Function

    End Class

End Namespace
