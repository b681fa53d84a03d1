Imports SyvonixCommon
Imports SyvonixSurvey
Imports SyvonixUsers

Namespace Analysis.UserData

    ''' <summary>A saved set of questions (AV_Survey_Profiles). ApplyTo: 1 its user, 2 the user's group, 3 the company, 4 everybody;
    ''' 0 is a user's "my view".</summary>
    Public Interface IProfileQuestions
        Inherits IExceptionnable
        ReadOnly Property Id As Integer
        Property Name As String
        Property ApplyTo As Integer
        ReadOnly Property CreatedBy As Integer
        Property Definition As String
        Property SurveyId As Integer
        Function GetQuestions() As IQuestionCollection
        Function Save(ByVal questions As IQuestionCollection) As Boolean
        Function Delete() As Boolean
    End Interface

    Friend Class ProfileQuestions
        Implements IProfileQuestions

        ''' <summary>
        ''' _id stays 0 until the first Save inserts the row; _createdBy is the owner written to the
        ''' UserId column.
        ''' </summary>
        Private _id, _createdBy As Integer
        Private _questions As String = ""
        Private _lastException As Exception

        Friend Sub New(Optional ByVal row As DataRow = Nothing)
            ' A new profile belongs to the current user, and a database row replaces this with its
            ' UserId.
            _createdBy = AppContext.GetUserId()
            If row Is Nothing Then Return
            _id = ToInt(row("SurveyProfileId"))
            Name = row("SurveyProfileName") & ""
            SurveyId = ToInt(row("SurveyId"))
            _createdBy = ToInt(row("UserId"))
            ApplyTo = ToInt(row("ApplyTo"))
            Definition = row("Definition") & ""
            ' The questions are kept as serialised text and turned back into a collection only in
            ' GetQuestions.
            _questions = row("Questions") & ""
        End Sub

        Public ReadOnly Property Id As Integer Implements IProfileQuestions.Id
            Get
                Return _id
            End Get
        End Property
        Public Property Name As String = "" Implements IProfileQuestions.Name
        Public Property ApplyTo As Integer = 1 Implements IProfileQuestions.ApplyTo
        Public Property Definition As String = "" Implements IProfileQuestions.Definition
        Public Property SurveyId As Integer Implements IProfileQuestions.SurveyId
        Public ReadOnly Property CreatedBy As Integer Implements IProfileQuestions.CreatedBy
            Get
                Return _createdBy
            End Get
        End Property
        Public ReadOnly Property LastException As Exception Implements IExceptionnable.LastException
            Get
                Return _lastException
            End Get
        End Property

        Public Function GetQuestions() As IQuestionCollection Implements IProfileQuestions.GetQuestions
            ' When no questions are saved, the result is an empty collection rather than Nothing.
            If _questions = "" Then Return QuestionFactory.GetCollection()
            Return SerializerBase(Of IQuestionCollection).FromText(_questions)
        End Function

        ''' <summary>Inserts (Id is then set) or updates the profile with the questions; a profile needs a name and questions.</summary>
        Public Function Save(ByVal questions As IQuestionCollection) As Boolean Implements IProfileQuestions.Save
            Try
                ' A Nothing collection is refused before anything is written.
                If questions Is Nothing Then Throw New ArgumentNullException("questions", "No questions to save")
                ' A name is required except for a "my view" (ApplyTo 0), and the name is stored
                ' trimmed.
                If ApplyTo <> 0 AndAlso Name.Trim() = "" Then Throw New ArgumentException("The name of the profile is empty")
                ' The serialised text replaces _questions even when the database write below
                ' fails.
                _questions = SerializerBase(Of IQuestionCollection).ToText(questions)
                ' The parameter order matches both the INSERT column list and the UPDATE SET list,
                ' and the UPDATE adds the id as its last parameter.
                Dim values As Object() = {Name.Trim(), SurveyId, _createdBy, ApplyTo, Definition, _questions}
                If _id = 0 Then
                    ' Insert returns the new id, so a second Save updates the same row instead of
                    ' inserting another.
                    _id = Insert("INSERT INTO AV_Survey_Profiles (SurveyProfileName,SurveyId,UserId,ApplyTo,Definition,Questions) VALUES (?,?,?,?,?,?)", values)
                Else
                    Run("UPDATE AV_Survey_Profiles SET SurveyProfileName=?,SurveyId=?,UserId=?,ApplyTo=?,Definition=?,Questions=? WHERE SurveyProfileId=?", values.Concat({_id}).ToArray())
                End If
                Return True
            Catch ex As Exception
                _lastException = ex
                Return False
            End Try
        End Function

        ''' <summary>Sends the profile to the recycle bin.</summary>
        Public Function Delete() As Boolean Implements IProfileQuestions.Delete
            Try
                ' Marks the row as deleted with the time as an OLE Automation date, and Find skips
                ' it from then on. With _id 0, no row matches.
                Run("UPDATE AV_Survey_Profiles SET isDeleted=-1,DeletionDate=? WHERE SurveyProfileId=?", Date.Now.ToOADate(), _id)
                Return True
            Catch ex As Exception
                _lastException = ex
                Return False
            End Try
        End Function
    End Class

    Public Class ProfileQuestionsFactory

        Public Shared Function GetProfile() As IProfileQuestions
            Return New ProfileQuestions()
        End Function

        ''' <summary>The saved profile; a new one for 0; Nothing when unknown or deleted.</summary>
        Public Shared Function GetProfile(ByVal id As Integer) As IProfileQuestions
            ' An id of 0 gives a new profile; an id that is unknown or deleted gives Nothing.
            If id = 0 Then Return New ProfileQuestions()
            Return Find("SurveyProfileId=?", id).FirstOrDefault()
        End Function

        ''' <summary>The profiles of the survey that the user sees: his own, his group's, his company's and everybody's.</summary>
        Public Shared Function GetCollection(ByVal surveyId As Integer, ByVal user As User) As IBasicList(Of IProfileQuestions)
            ' DbItem.SAVE_LEVELS is a condition that takes three more parameters after the survey
            ' id: the user id, then the group id twice.
            Return Find("SurveyId=? AND " & DbItem.SAVE_LEVELS, surveyId, user.Id, user.GroupId, user.GroupId)
        End Function

        ''' <summary>The current user's "my view" of the open survey, Nothing when none is saved.</summary>
        Public Shared Function GetMyView() As IProfileQuestions
            ' The "my view" is the current user's ApplyTo 0 profile for the open survey, and the
            ' survey id is 0 when no survey is open.
            Return Find("ApplyTo=0 AND UserId=? AND SurveyId=?", AppContext.GetUserId(), MyViewSurveyId()).FirstOrDefault()
        End Function

        Public Shared Function SaveMyView(ByVal questions As IQuestionCollection) As Boolean
            ' Reuses the saved view when there is one, so repeated calls update one row instead of
            ' adding new ones; otherwise a level-0 profile is created for the open survey.
            Dim view As IProfileQuestions = If(GetMyView(), New ProfileQuestions() With {.ApplyTo = 0, .SurveyId = MyViewSurveyId()})
            Return view.Save(questions)
        End Function

        Private Shared Function MyViewSurveyId() As Integer
            Dim survey As ISurvey = AppContext.GetSurvey()
            Return If(survey Is Nothing, 0, survey.Id)
        End Function

        Private Shared Function Find(ByVal where As String, ByVal ParamArray values() As Object) As BasicList(Of IProfileQuestions)
            ' Every query leaves out deleted profiles and sorts by name, and the values fill the ?
            ' placeholders of where in order.
            Return New BasicList(Of IProfileQuestions)(Rows("SELECT * FROM AV_Survey_Profiles WHERE isDeleted=0 AND " & where & " ORDER BY SurveyProfileName", values).Cast(Of DataRow)().Select(Function(r) New ProfileQuestions(r)))
        End Function

    End Class

End Namespace
