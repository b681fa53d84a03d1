Imports SyvonixDAL

Namespace SyvonixSurvey

    ''' <summary>Surveys of AV_Surveys (the least the administration pages need; the survey issue owns this type).</summary>
    Public Class SurveyFactory

        Private Class Survey
            Implements ISurvey
            Public Property Id As Integer Implements ISurvey.Id
            Public Property Name As String Implements ISurvey.Name
        End Class

        Private Class SurveyCollection
            Inherits List(Of ISurvey)
            Implements ISurveyCollection
        End Class

        ''' <summary>The surveys a user may open: all surveys not deleted.</summary>
        Public Shared Function GetCollection(ByVal user As SyvonixUsers.User) As ISurveyCollection
            Dim list As New SurveyCollection()
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT SurveyId,Name FROM AV_Surveys WHERE isDeleted=0 ORDER BY Name")
            While reader IsNot Nothing AndAlso reader.Read()
                list.Add(New Survey With {.Id = SyvonixCommon.Converter.ToInt(reader("SurveyId")), .Name = reader("Name") & ""})
            End While
            Return list
        End Function

    End Class

End Namespace
