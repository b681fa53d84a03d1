Imports SyvonixUsers

Namespace SyvonixSurvey

    ''' <summary>The surveys that a group may use (a row of AV_Survey_Settings with UserId 0 each) and the
    ''' settings of groups and users for them.</summary>
    Public Class SurveySettingsFactory

        Public Shared Function GetDefault() As ISurveySettings
            ' Reads the row keyed SurveyId 0, GroupId 0, UserId 0 if there is one; otherwise the
            ' property defaults stay.
            Return New SurveySettings(0, 0, 0)
        End Function

        Public Shared Function GetByGroup(ByVal surveyId As Integer, ByVal group As Group) As ISurveySettings
            ' A group row with no user layer, so UserSettings is Nothing.
            Return New SurveySettings(surveyId, group.Id, 0)
        End Function

        ''' <summary>The group's settings overlaid with the user's own ones, which UserSettings holds.</summary>
        Public Shared Function GetByUser(ByVal surveyId As Integer, ByVal user As User) As ISurveySettings
            Dim settings As New SurveySettings(surveyId, user.GroupId, 0)
            ' The user's row has GroupId 0, so it is keyed only by survey and user and does not
            ' depend on the user's group.
            settings.UserLayer = New SurveySettings(surveyId, 0, user.Id)
            ' Only values the user changed from the marker override the group's. Example: a user
            ' LanguageId of 2 replaces the group's, while a user WeightingId of -9999 keeps the
            ' group's. Save on the returned object writes the merged values into the group's row;
            ' the user's own values are saved through UserSettings.
            settings.Merge(settings.UserLayer.ToXml(), True)
            Return settings
        End Function

        Public Shared Function GetCollection(ByVal group As Group) As ISurveySettingsCollection
            Dim list As New SurveySettingsCollection()
            ' One settings object for each survey the group may use, in SurveyId order. Each
            ' constructor runs its own query.
            For Each row As DataRow In Rows("SELECT SurveyId FROM AV_Survey_Settings WHERE GroupId=? AND UserId=0 ORDER BY SurveyId", group.Id)
                list.Add(New SurveySettings(ToInt(row(0)), group.Id, 0))
            Next
            Return list
        End Function

        Public Shared Function GetCollection(ByVal user As User) As ISurveySettingsCollection
            Dim list As New SurveySettingsCollection()
            For Each row As DataRow In Rows("SELECT SurveyId FROM AV_Survey_Settings WHERE GroupId=? AND UserId=0 ORDER BY SurveyId", user.GroupId)
                ' GetByUser reads the group row and the user row for each survey, so every survey
                ' costs two more queries.
                list.Add(GetByUser(ToInt(row(0)), user))
            Next
            Return list
        End Function

        Public Shared Sub AddSurvey(ByVal surveyId As Integer, ByVal groupId As Integer)
            ' Checking first keeps a repeated call from adding a second group row. The empty
            ' Settings means the property defaults apply.
            If Rows("SELECT 1 FROM AV_Survey_Settings WHERE SurveyId=? AND GroupId=? AND UserId=0", surveyId, groupId).Count = 0 Then
                Run("INSERT INTO AV_Survey_Settings (SurveyId,GroupId,UserId,Settings) VALUES (?,?,0,'')", surveyId, groupId)
            End If
        End Sub

        Public Shared Sub RemoveSurvey(ByVal surveyId As Integer, ByVal groupId As Integer)
            ' Only the group's row is deleted. Users' rows, stored with GroupId 0, stay.
            Run("DELETE FROM AV_Survey_Settings WHERE SurveyId=? AND GroupId=? AND UserId=0", surveyId, groupId)
        End Sub

    End Class

    Friend Class SurveySettingsCollection
        Inherits List(Of ISurveySettings)
        Implements ISurveySettingsCollection

        ''' <summary>&lt;root&gt; with one &lt;s id n off s w u p lg/&gt; a survey (name, offline state and setting ids).</summary>
        Public Function ToXml() As String Implements ISurveySettingsCollection.ToXml
            Dim doc As New Xml.XmlDocument()
            doc.AppendChild(doc.CreateElement("root"))
            For Each settings As ISurveySettings In Me
                ' Each survey is loaded by id. Settings whose survey no longer exists are skipped,
                ' but surveys in the recycle bin are still listed, because GetSurvey does not test
                ' isDeleted.
                Dim survey As ISurvey = SurveyFactory.GetSurvey(settings.SurveyId)
                If survey Is Nothing Then Continue For
                Dim node As Xml.XmlElement = doc.CreateElement("s")
                Dim values As Object() = {survey.Id, survey.Name, settings.IsOffLine, settings.SubPopulationId, settings.WeightingId, settings.UniverseId, settings.PackageId, settings.LanguageId}
                Dim names As String() = {"id", "n", "off", "s", "w", "u", "p", "lg"}
                For i As Integer = 0 To names.Length - 1
                    ' Names pair with values by index. Example for a group with stored defaults:
                    ' <s id="12" n="Panel" off="0" s="-10" w="-10" u="-10" p="-1" lg="-10"/>.
                    node.SetAttribute(names(i), CStr(values(i)))
                Next
                doc.DocumentElement.AppendChild(node)
            Next
            Return doc.OuterXml
        End Function
    End Class

End Namespace
