Imports SyvonixCommon
Imports SyvonixUsers

Namespace SyvonixSurvey

    ''' <summary>The surveys of AV_Surveys that are not in the recycle bin.</summary>
    Public Class SurveyFactory

        ''' <summary>
        ''' Each row becomes a Survey built from its columns, and the list keeps the query's Name
        ''' order. isDeleted=0 leaves out surveys in the recycle bin. If the query fails, Rows gives
        ''' no rows, so the result is an empty list and no exception is thrown.
        ''' </summary>
        Public Shared Function GetCollection() As ISurveyCollection
            Dim list As New SurveyCollection()
            For Each row As DataRow In Rows("SELECT * FROM AV_Surveys WHERE isDeleted=0 ORDER BY Name")
                list.Add(New Survey(row))
            Next
            Return list
        End Function

        ''' <summary>The surveys that the user's group may use.</summary>
        Public Shared Function GetCollection(ByVal user As User) As ISurveyCollection
            Dim list As New SurveyCollection()
            ' The inner join keeps a survey only when the group has its row in AV_Survey_Settings,
            ' the row that SurveySettingsFactory.AddSurvey inserts. UserId=0 leaves out per-user
            ' rows, so a user's own settings never add the survey a second time.
            For Each row As DataRow In Rows("SELECT AV_Surveys.* FROM AV_Surveys INNER JOIN AV_Survey_Settings ON AV_Surveys.SurveyId=AV_Survey_Settings.SurveyId WHERE isDeleted=0 AND GroupId=? AND UserId=0 ORDER BY Name", user.GroupId)
                list.Add(New Survey(row))
            Next
            Return list
        End Function

        ''' <summary>A new survey, saved by its Save.</summary>
        Public Shared Function GetSurvey() As ISurvey
            Return New Survey()
        End Function

        ''' <summary>The survey, Nothing when there is none with that id.</summary>
        Public Shared Function GetSurvey(ByVal id As Integer) As ISurvey
            Dim found As DataRowCollection = Rows("SELECT * FROM AV_Surveys WHERE SurveyId=?", id)
            ' Only the first row is used. isDeleted is not tested here, unlike GetCollection, so a
            ' survey in the recycle bin is still returned by its id.
            Return If(found.Count = 0, Nothing, New Survey(found(0)))
        End Function

        Public Shared Function GetSurveyCount() As Integer
            ' The count comes from building the whole collection, so every survey that is not
            ' deleted is loaded from its row just to be counted.
            Return GetCollection().Count
        End Function

        ''' <summary>Reads every survey's data file again; False when one cannot be read.</summary>
        Public Shared Function ReloadAllSurveys() As Boolean
            Dim ok As Boolean = True
            For Each survey As ISurvey In GetCollection()
                ' The non-short-circuit And, with Reload on its left, makes every survey reload
                ' even after one fails. Once any reload returns False, ok stays False.
                ok = survey.Reload() And ok
            Next
            Return ok
        End Function

        Public Shared Function GetLanguages(ByVal ctrl As BRISATECCTRLLib.Analyse, ByVal survey As ISurvey) As IEnumerable(Of ISurveyLanguage)
            ' ctrl is not used; the languages come only from the survey.
            Return survey.Languages
        End Function

        ''' <summary>The application's default language (English).</summary>
        Public Shared Function GetDefaultLanguage() As ISurveyLanguage
            Return New SurveyLanguage With {.Id = eLanguageId.eng_uk, .Name = LanguageFactory.GetLanguage(eLanguageId.eng_uk).Name, .Visible = True}
        End Function

        ''' <summary>The survey's data file (index 0) then its categories in their order.</summary>
        Public Shared Function GetSurveyDataSources(ByVal surveyId As Integer) As IBasicList(Of ISurveyDataSource)
            Dim list As New BasicList(Of ISurveyDataSource)
            Dim survey As ISurvey = GetSurvey(surveyId)
            ' An unknown id gives an empty list, with no data-file entry at index 0, so callers
            ' cannot assume index 0 exists.
            If survey Is Nothing Then Return list
            list.Add(survey.DataSource)
            For Each row As DataRow In Rows("SELECT * FROM AV_Survey_DataSources WHERE SurveyId=? ORDER BY SortOrder, DataSourceId", surveyId)
                ' & "" turns a DBNull Path into "". Type is the stored integer cast to
                ' eDataSourceType. Rows with equal SortOrder are ordered by DataSourceId.
                list.Add(New SurveyDataSource With {.Id = ToInt(row("DataSourceId")), .Path = row("Path") & "", .Type = CType(ToInt(row("Type")), eDataSourceType)})
            Next
            Return list
        End Function

        Public Shared Function GetEquivalenceMap(ByVal source As ISurvey, ByVal target As ISurvey) As ISurveysEquivalenceMap
            ' The map keeps target so GetEquivalent can search its questions by shortcut; source
            ' gives only its id.
            Return New SurveysEquivalenceMap With {.SourceSurveyId = source.Id, .TargetSurveyId = target.Id, .Target = target}
        End Function

    End Class

End Namespace
