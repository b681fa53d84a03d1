Imports SyvonixCommon
Imports SyvonixDAL

Namespace SyvonixProcess

    ''' <summary>An AV_Tasks row: StartHour holds Hour:Minute as a day fraction, EveryValue the day of the month or
    ''' of the week, ApplyTo the inversion type, LatestStarting the last scheduled run, ProgramPath the command line of a
    ''' launch task (the task page neither shows nor posts it), isRunning whether the pool runs it now.</summary>
    Friend Class Task
        Implements ITask

        ''' <summary>
        ''' 0 marks a task not yet stored; Save inserts while it is 0 and updates otherwise.
        ''' </summary>
        Private _id As Integer
        ''' <summary>
        ''' LatestStarting as an OA date; 0 means never run, which Periodicity treats as due from
        ''' the start of today.
        ''' </summary>
        Private _lastExecution As Double
        Private _lastException As Exception
        ''' <summary>
        ''' Taken from isRunning on load; nothing in this class changes it.
        ''' </summary>
        Private _isRunning As Boolean
        ''' <summary>
        ''' Loaded from the row, but Save never writes it back.
        ''' </summary>
        Friend ProgramPath As String = ""
        ''' <summary>
        ''' Created once; callers change the schedule through its properties, and Save writes them.
        ''' </summary>
        Private ReadOnly _periodicity As New Periodicity()
        ''' <summary>
        ''' Run attempt number; IsResuming is true from 2 on. Neither loaded nor saved here.
        ''' </summary>
        Friend Attempt As Integer
        ''' <summary>
        ''' Returned by Report; neither loaded nor saved here.
        ''' </summary>
        Friend ReportText As String = ""

        Public Property Name As String = "" Implements ITask.Name
        Public Property Description As String = "" Implements ITask.Description
        Public Property Type As eTaskType Implements ITask.Type
        Public Property IsDisabled As Boolean Implements ITask.IsDisabled
        Public Property SuccessTaskId As Integer Implements ITask.SuccessTaskId
        Public Property FailTaskId As Integer Implements ITask.FailTaskId
        Public Property EmailId As Integer Implements ITask.EmailId
        Public Property SurveyId As Integer Implements ITask.SurveyId
        Public Property Parameters As String = "" Implements ITask.Parameters
        Public Property InversionType As SyvonixSurvey.eInversionType Implements ITask.InversionType

        ''' <summary>
        ''' When the query fails or no row matches, every field keeps its default and Id stays 0, so
        ''' callers detect a missing task by Id = 0.
        ''' </summary>
        Public Sub New(ByVal id As Integer)
            Dim dr As IDataReader = QueryFactory.GetQuery().GetReader("SELECT * FROM AV_Tasks WHERE TaskId=?", id)
            If dr Is Nothing Then Return
            ' Using closes the reader once the single row is read.
            Using dr
                If dr.Read() Then Load(dr)
            End Using
        End Sub

        ''' <summary>
        ''' For a reader already positioned on a row; the caller owns the reader and closes it.
        ''' </summary>
        Friend Sub New(ByVal dr As IDataReader)
            Load(dr)
        End Sub

        Private Sub Load(ByVal dr As IDataReader)
            _id = Converter.ToInt(dr("TaskId"))
            Name = dr("Name") & ""
            Description = dr("Description") & ""
            Type = CType(Converter.ToInt(dr("Type")), eTaskType)
            IsDisabled = Converter.ToBoolean(dr("isDisabled"))
            _lastExecution = Converter.ToDouble(dr("LatestStarting"))
            _isRunning = Converter.ToBoolean(dr("isRunning"))
            ProgramPath = dr("ProgramPath") & ""
            _periodicity.Frequence = CType(Converter.ToInt(dr("EveryType")), eTaskFrequence)
            ' StartHour is a fraction of a day. Example: 0.5625 × 1440 = 810 minutes, giving Hour
            ' 13 and Minute 30; CInt rounds to the nearest minute, with halves going to the even
            ' number.
            Dim minutes As Integer = CInt(Converter.ToDouble(dr("StartHour")) * 1440)
            _periodicity.Hour = minutes \ 60
            _periodicity.Minute = minutes Mod 60
            ' EveryValue goes into Day only for monthly tasks and into WeekDay only for weekly
            ' ones; for other frequencies both stay 0.
            If _periodicity.Frequence = eTaskFrequence.EveryMonth Then _periodicity.Day = Converter.ToInt(dr("EveryValue"))
            If _periodicity.Frequence = eTaskFrequence.EveryWeek Then _periodicity.WeekDay = Converter.ToInt(dr("EveryValue"))
            EmailId = Converter.ToInt(dr("EmailId"))
            SurveyId = Converter.ToInt(dr("SurveyId"))
            InversionType = CType(Converter.ToInt(dr("ApplyTo")), SyvonixSurvey.eInversionType)
            Parameters = dr("Parameters") & ""
            SuccessTaskId = Converter.ToInt(dr("TaskIdWhenTaskSuccess"))
            FailTaskId = Converter.ToInt(dr("TaskIdWhenTaskAbort"))
        End Sub

        Public ReadOnly Property Id As Integer Implements ITask.Id
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property Periodicity As Periodicity Implements ITask.Periodicity
            Get
                Return _periodicity
            End Get
        End Property

        Public ReadOnly Property LastException As Exception Implements ITask.LastException
            Get
                Return _lastException
            End Get
        End Property

        Public ReadOnly Property IsRunning As Boolean Implements ITask.IsRunning
            Get
                Return _isRunning
            End Get
        End Property

        Public ReadOnly Property LastExecution As Double Implements ITask.LastExecution
            Get
                Return _lastExecution
            End Get
        End Property

        Public ReadOnly Property NextExecution As Double Implements ITask.NextExecution
            Get
                ' Computed on each read from the last run and the current time, so for an hourly
                ' task that never ran, two reads give different values.
                Return If(IsDisabled, 0, _periodicity.GetNext(_lastExecution, Date.Now))
            End Get
        End Property

        Public ReadOnly Property Report As Object Implements ITask.Report
            Get
                Return ReportText
            End Get
        End Property

        Public Function IsResuming() As Boolean Implements ITask.IsResuming
            ' Attempt 1 is a first run; 2 and beyond are resumed runs.
            Return Attempt > 1
        End Function

        ''' <summary>
        ''' Writes both the field and the LatestStarting column; Save never writes that column, so
        ''' this is its only writer in this class.
        ''' </summary>
        Friend Sub SetLastExecution(ByVal value As Double)
            _lastExecution = value
            QueryFactory.GetQuery().Execute("UPDATE AV_Tasks SET LatestStarting=? WHERE TaskId=?", value, _id)
        End Sub

        Public Function Save() As Boolean Implements ITask.Save
            Dim q As Query = QueryFactory.GetQuery()
            Dim p As Periodicity = _periodicity
            ' The reverse of Load: EveryValue stores Day for monthly tasks, WeekDay for weekly
            ' ones and 0 otherwise.
            Dim everyValue As Integer = If(p.Frequence = eTaskFrequence.EveryMonth, p.Day, If(p.Frequence = eTaskFrequence.EveryWeek, p.WeekDay, 0))
            ' StartHour goes back to a day fraction, so 13:30 gives 810 / 1440 = 0.5625, and
            ' isDisabled is stored as -1 for True. The last value is the UserId for an insert and
            ' the TaskId for an update, so one array fills both statements' ? markers in order.
            Dim values() As Object = {Name, CInt(Type), Description, (p.Hour * 60 + p.Minute) / 1440.0, CInt(p.Frequence), everyValue, If(IsDisabled, -1, 0),
                EmailId, SurveyId, CInt(InversionType), Parameters, SuccessTaskId, FailTaskId, If(_id = 0, AppContext.GetUserId(), _id)}
            Dim ok As Boolean
            ' The task limit is checked only for new tasks; an update is never blocked by it.
            If _id = 0 AndAlso MaxTasksReached(q) Then Return False
            If _id = 0 Then
                ok = q.Insert("INSERT INTO AV_Tasks (Name,Type,Description,StartHour,EveryType,EveryValue,isDisabled,EmailId,SurveyId,ApplyTo,Parameters,TaskIdWhenTaskSuccess,TaskIdWhenTaskAbort,UserId) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?)", _id, values)
            Else
                ok = q.Execute("UPDATE AV_Tasks SET Name=?,Type=?,Description=?,StartHour=?,EveryType=?,EveryValue=?,isDisabled=?,EmailId=?,SurveyId=?,ApplyTo=?,Parameters=?,TaskIdWhenTaskSuccess=?,TaskIdWhenTaskAbort=? WHERE TaskId=?", values)
            End If
            ' On failure the reason goes to LastException, as with the limit check.
            If Not ok Then _lastException = q.LastException
            Return ok
        End Function

        ''' <summary>True, with the reason in LastException, when the signed-in user has his right's "ScheduledTasks"
        ''' MaxUnits tasks already (csTasks.Save's rule); a task saved by no user is not counted.</summary>
        Private Function MaxTasksReached(ByVal q As Query) As Boolean
            Dim userId As Integer = AppContext.GetUserId()
            ' With no signed-in user the limit is not applied.
            If userId = 0 Then Return False
            Using dr As IDataReader = q.GetReader("SELECT COUNT(TaskId) FROM AV_Tasks WHERE UserId=?", userId)
                ' Example: with MaxUnits 5 and 5 tasks already owned by the user, 5 < 5 is false,
                ' so the limit is reached, while with 4 tasks the save goes on. A failed count
                ' query also lets the save go on.
                If dr Is Nothing OrElse Not dr.Read() OrElse Converter.ToInt(dr(0)) < AppContext.GetRight().Analyse("ScheduledTasks").MaxUnits Then Return False
            End Using
            ' The refusal message comes from the application translations.
            _lastException = New InvalidOperationException(AppContext.GetTranslation()("err-80016"))
            Return True
        End Function

        Public Function Delete() As Boolean Implements ITask.Delete
            Dim q As Query = QueryFactory.GetQuery()
            ' Deletes the row, then clears the success and failure links that point at it in other
            ' tasks, so no chain leads to a removed task. AndAlso stops at the first failing
            ' statement and leaves the later links in place, and that failure goes to
            ' LastException.
            If q.Execute("DELETE FROM AV_Tasks WHERE TaskId=?", _id) AndAlso q.Execute("UPDATE AV_Tasks SET TaskIdWhenTaskSuccess=0 WHERE TaskIdWhenTaskSuccess=?", _id) _
                AndAlso q.Execute("UPDATE AV_Tasks SET TaskIdWhenTaskAbort=0 WHERE TaskIdWhenTaskAbort=?", _id) Then Return True
            _lastException = q.LastException
            Return False
        End Function

    End Class

End Namespace
