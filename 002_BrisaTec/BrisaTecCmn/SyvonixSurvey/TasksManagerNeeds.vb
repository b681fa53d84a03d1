Imports SyvonixCommon
Imports SyvonixDAL

' The least of SyvonixSurvey that the tasks part calls, until the survey part lands: surveys read from AV_Surveys;
' Reload and GenerateXml belong to the survey part.
Namespace SyvonixSurvey

    Public Enum eInversionType
        QES = 0
        SQL = 4
    End Enum

    Public Interface ISurveyState
        ReadOnly Property InversionProgress As Integer
    End Interface

    Public Interface ISurvey
        ReadOnly Property Id As Integer
        ReadOnly Property Name As String
        ReadOnly Property IsDeleted As Boolean
        ReadOnly Property LastException As Exception
        Function Reload() As Boolean
        Function GetSurveyState() As ISurveyState
    End Interface

    Public Interface ISurveyCollection
        Inherits IEnumerable(Of ISurvey)
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal index As Integer) As ISurvey
    End Interface

    Public Class SurveyFactory

        Private Class Survey
            Implements ISurvey, ISurveyState
            Public Property Id As Integer Implements ISurvey.Id
            Public Property Name As String Implements ISurvey.Name
            Public Property IsDeleted As Boolean Implements ISurvey.IsDeleted
            Public Property LastException As Exception Implements ISurvey.LastException
            Public ReadOnly Property InversionProgress As Integer Implements ISurveyState.InversionProgress
            Public Function Reload() As Boolean Implements ISurvey.Reload
                LastException = New NotSupportedException("The survey part does not reload surveys yet")
                Return False
            End Function
            Public Function GetSurveyState() As ISurveyState Implements ISurvey.GetSurveyState
                Return Me
            End Function
        End Class

        Private Class SurveyCollection
            Inherits List(Of ISurvey)
            Implements ISurveyCollection
            Public Overloads ReadOnly Property Count As Integer Implements ISurveyCollection.Count
                Get
                    Return MyBase.Count
                End Get
            End Property
            Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As ISurvey Implements ISurveyCollection.Item
                Get
                    Return MyBase.Item(index)
                End Get
            End Property
        End Class

        Private Shared Function Read(ByVal sql As String, ByVal ParamArray values() As Object) As SurveyCollection
            Dim list As New SurveyCollection()
            Dim dr As IDataReader = QueryFactory.GetQuery().GetReader(sql, values)
            If dr Is Nothing Then Return list
            Using dr
                While dr.Read()
                    list.Add(New Survey With {.Id = Converter.ToInt(dr("SurveyId")), .Name = dr("Name") & "", .IsDeleted = Converter.ToBoolean(dr("isDeleted"))})
                End While
            End Using
            Return list
        End Function

        Public Shared Function GetSurvey(ByVal id As Integer) As ISurvey
            Return Read("SELECT * FROM AV_Surveys WHERE SurveyId=?", id).FirstOrDefault()
        End Function

        Public Shared Function GetCollection() As ISurveyCollection
            Return Read("SELECT * FROM AV_Surveys WHERE isDeleted=0 ORDER BY Name")
        End Function

        ''' <summary>The surveys a user may open (administration pages): all of them here.</summary>
        Public Shared Function GetCollection(ByVal user As SyvonixUsers.User) As ISurveyCollection
            Return GetCollection()
        End Function

    End Class

    Public Class SurveyStructure
        Public Delegate Sub DoneEvent(ByVal generator As SurveyStructure)
        Public Event OnDone As DoneEvent
        Public ReadOnly SurveyId As Integer

        Public Sub New(ByVal surveyId As Integer)
            Me.SurveyId = surveyId
        End Sub

        Public Sub GenerateXml()
            RaiseEvent OnDone(Me)
        End Sub
    End Class

End Namespace

Namespace SyvonixCommon

    Partial Public Class AppContext
        Public Shared Sub OpenSurvey(ByVal surveyId As Integer)
        End Sub
    End Class

End Namespace
