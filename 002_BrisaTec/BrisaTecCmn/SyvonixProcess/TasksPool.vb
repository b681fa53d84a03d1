Imports System.Text.RegularExpressions
Imports System.Threading
Imports SyvonixCommon
Imports SyvonixDAL

Namespace SyvonixProcess

    ''' <summary>Every 5 seconds starts the tasks of AV_Tasks that are due (or due for a retry), each on its own
    ''' thread; a failed run is tried again after AV_TaskType.TryTime minutes until MaxTryCount runs, then the
    ''' fail task is chained; a successful run chains the success task.</summary>
    Friend Class TasksPool
        Implements ITasksPool

        ''' <summary>
        ''' Shared, so every pool in the process sees the same set of ids that are executing. Run
        ''' adds an id before starting its thread, and Execute removes it, so one task never runs
        ''' twice at once.
        ''' </summary>
        Private Shared ReadOnly _running As New HashSet(Of Integer)
        ''' <summary>
        ''' Maps a task id to its next attempt number and the due time of that retry, as an OLE
        ''' Automation date. Execute writes it after a failure that has tries left, and Tick reads
        ''' it in place of the periodicity.
        ''' </summary>
        Private ReadOnly _retries As New Dictionary(Of Integer, KeyValuePair(Of Integer, Double))
        ''' <summary>
        ''' The field holds the timer that Tick runs on.
        ''' </summary>
        Private _timer As Timer

        Public Event OnStart As TaskEventHandler Implements ITasksPool.OnStart
        Public Event OnStop As TaskEventHandler Implements ITasksPool.OnStop
        Public Event OnSuccess As TaskEventHandler Implements ITasksPool.OnSuccess
        Public Event OnError As TaskEventHandler Implements ITasksPool.OnError

        ''' <summary>Records in AV_Tasks.isRunning whether the task runs, for the site's task pages.</summary>
        Private Shared Sub SetRunning(ByVal id As Integer, ByVal running As Boolean)
            ' True is stored as -1 and false as 0.
            QueryFactory.GetQuery().Execute("UPDATE AV_Tasks SET isRunning=? WHERE TaskId=?", If(running, -1, 0), id)
        End Sub

        ''' <summary>Starts the scheduling; no task runs yet, whatever a stopped pool left recorded.</summary>
        Public Sub StartPool() Implements ITasksPool.StartPool
            ' Clears every flag left behind by an earlier process, since _running starts empty.
            QueryFactory.GetQuery().Execute("UPDATE AV_Tasks SET isRunning=0")
            ' Tick fires at once and then every 5000 ms on thread-pool threads, so two ticks can
            ' overlap; the _running check in Run keeps a task from starting twice.
            _timer = New Timer(AddressOf Tick, Nothing, 0, 5000)
        End Sub

        Public Sub StartTask(ByVal task As ITask) Implements ITasksPool.StartTask
            ' The task is reloaded by id, so the run uses the stored state, not the caller's
            ' object. It runs as manual, so LastExecution is left unchanged.
            Run(New Task(task.Id), True)
        End Sub

        Private Sub Tick(ByVal state As Object)
            Dim now As Date = Date.Now
            ' Tasks are reloaded on every tick, so edits to AV_Tasks take effect without
            ' restarting the pool.
            For Each t As Task In New TaskCollection()
                If t.IsDisabled Then Continue For
                Dim retry As KeyValuePair(Of Integer, Double)
                Dim due As Double
                SyncLock _retries
                    ' A pending retry replaces the periodic schedule and carries its attempt
                    ' number into the run.
                    If _retries.TryGetValue(t.Id, retry) Then
                        t.Attempt = retry.Key
                        due = retry.Value
                    Else
                        due = t.Periodicity.GetNext(t.LastExecution, now)
                    End If
                End SyncLock
                ' A due value of 0 or less never starts. For example, a due of 45000.5 with now at
                ' 45000.6 is past, so the task runs.
                If due > 0 AndAlso due <= now.ToOADate() Then Run(t, False)
            Next
        End Sub

        Private Sub Run(ByVal t As Task, ByVal isManual As Boolean)
            ' Id 0 is what GetTask gives when no stored task matches, and it is also the "no
            ' chain" value.
            If t.Id = 0 Then Return
            SyncLock _running
                ' HashSet.Add returns False when the id is already present, which drops a second
                ' start from an overlapping tick or a manual request.
                If Not _running.Add(t.Id) Then Return
            End SyncLock
            SetRunning(t.Id, True)
            If t.Attempt = 0 Then t.Attempt = 1
            ' Only a scheduled first attempt stamps LastExecution. Retries, manual starts and
            ' chained runs leave the periodic schedule alone.
            If Not isManual AndAlso t.Attempt = 1 Then t.SetLastExecution(Date.Now.ToOADate())
            Dim th As New Thread(Sub() Execute(t))
            ' A background thread does not keep the process alive at shutdown.
            th.IsBackground = True
            th.Start()
        End Sub

        Private Sub Execute(ByVal t As Task)
            RaiseEvent OnStart(t)
            Dim ok As Boolean
            Try
                ' Either a False result or an exception counts as a failure. The exception text
                ' then becomes the report.
                ok = Work(t)
            Catch ex As Exception
                t.ReportText = ex.ToString()
            End Try
            Dim chained As Integer = If(ok, t.SuccessTaskId, 0)
            SyncLock _retries
                ' Any earlier retry entry is dropped. A success clears it, and a failure either
                ' replaces it below or ends the series.
                _retries.Remove(t.Id)
                If Not ok Then
                    ' When the type has no row, these defaults give no retry, and the fail task is
                    ' chained at once.
                    Dim maxTry As Integer = 1, tryTime As Double = 0
                    Dim dr As IDataReader = QueryFactory.GetQuery().GetReader("SELECT MaxTryCount, TryTime FROM AV_TaskType WHERE TaskTypeId=?", CInt(t.Type))
                    If dr IsNot Nothing AndAlso dr.Read() Then
                        maxTry = Converter.ToInt(dr(0))
                        tryTime = Converter.ToDouble(dr(1))
                    End If
                    ' Example with MaxTryCount 3 and TryTime 10: attempt 1 fails and stores (2,
                    ' now+10 min); attempt 2 stores (3, …); attempt 3 fails with 3 < 3 false, so
                    ' FailTaskId is chained.
                    If t.Attempt < maxTry Then
                        _retries(t.Id) = New KeyValuePair(Of Integer, Double)(t.Attempt + 1, Date.Now.AddMinutes(tryTime).ToOADate())
                    Else
                        chained = t.FailTaskId
                    End If
                End If
            End SyncLock
            ' Events come in this order: OnStart, then OnSuccess or OnError, then OnStop.
            If ok Then RaiseEvent OnSuccess(t) Else RaiseEvent OnError(t)
            SyncLock _running
                ' The id is released before the chained run, so a chain that points back to the
                ' same task can still start.
                _running.Remove(t.Id)
            End SyncLock
            SetRunning(t.Id, False)
            RaiseEvent OnStop(t)
            ' A chained task runs as manual: attempt 1, on a new thread, with its own
            ' LastExecution left unchanged.
            If chained <> 0 Then Run(New Task(chained), True)
        End Sub

        ''' <summary>The work of the task's type; the report says what failed.</summary>
        Private Shared Function Work(ByVal t As Task) As Boolean
            ' Only the types listed here have built-in work. Every other type falls through and
            ' launches ProgramPath.
            Select Case t.Type
                Case eTaskType.None
                    Return True
                Case eTaskType.AdministrativTask
                    Return EmptyRecycleBin(t)
                Case eTaskType.ReloadData, eTaskType.BackupSurvey
                    Return ReloadSurvey(t)
                Case eTaskType.AnalyseData, eTaskType.InverseSurvey
                    Return ReloadSurvey(t, True)
            End Select
            ' The first token, quoted or not, is the program and the rest is arguments. For
            ' example, "C:\a b\x.exe" /q gives the path C:\a b\x.exe and the arguments /q. A blank
            ' ProgramPath does not match.
            Dim m As Match = Regex.Match(t.ProgramPath, "^\s*(""[^""]*""|\S+)\s*(.*)$")
            If Not m.Success Then
                t.ReportText = "No program to start"
                Return False
            End If
            Return RunProgram(t, m.Groups(1).Value.Trim(""""c), m.Groups(2).Value)
        End Function

        Private Shared Function RunProgram(ByVal t As Task, ByVal path As String, ByVal arguments As String) As Boolean
            ' IsWait makes Start block until the program ends. Start returns False with
            ' LastException set when it fails.
            Dim p As New Process() With {.FilePath = path, .Parameters = arguments, .IsWait = True}
            If p.Start() Then Return True
            t.ReportText = p.LastException.Message
            Return False
        End Function

        ''' <summary>Reloads the task's survey; inverting runs BIN_PATH\DataInverter.exe on its data file first and waits for
        ''' its end ("file" /invert /type:N, the SQL type adding the task's survey and its Parameters as the connection).</summary>
        Private Shared Function ReloadSurvey(ByVal t As Task, Optional ByVal invert As Boolean = False) As Boolean
            Dim survey As SyvonixSurvey.ISurvey = SyvonixSurvey.SurveyFactory.GetSurvey(t.SurveyId)
            If survey Is Nothing Then
                t.ReportText = "The survey " & t.SurveyId & " does not exist"
                Return False
            End If
            If invert Then
                Dim arguments As String = """" & SyvonixSurvey.FullPath(survey.DataSource.Path) & """ /invert /type:" & CInt(t.InversionType)
                If t.InversionType = SyvonixSurvey.eInversionType.SQL Then arguments &= " /surveyId:" & t.SurveyId & " /surveyConnection:""" & t.Parameters & """"
                ' A failed inversion stops before the reload, keeping the report that RunProgram
                ' wrote.
                If Not RunProgram(t, AppSettings.GetInstance()(AppSettings.eKey.BIN_PATH) & "DataInverter.exe", arguments) Then Return False
            End If
            If survey.Reload() Then Return True
            t.ReportText = survey.LastException.Message
            Return False
        End Function

        ''' <summary>Purges the deleted rows of the bins that Parameters names as the task page writes them (Company;Survey;Right):
        ''' Company, Group or User is the bin of users, groups and companies.</summary>
        Private Shared Function EmptyRecycleBin(ByVal t As Task) As Boolean
            Dim q As Query = QueryFactory.GetQuery()
            ' Nothing becomes "", which splits into one empty name that maps to no table, so the
            ' result is True.
            For Each bin As String In (t.Parameters & "").Split(";"c)
                ' Any of Company, Group or User purges all three user tables, Survey purges
                ' AV_Surveys and Right purges AV_Rights. Other names purge nothing. Table names
                ' only ever come from these fixed strings.
                Dim tables As String() = If({"Company", "Group", "User"}.Contains(bin), {"AV_Users", "AV_Groups", "AV_Companies"}, If({"Survey", "Right"}.Contains(bin), {"AV_" & bin & "s"}, {}))
                For Each table As String In tables
                    ' The first failed delete ends the task, but tables purged before it stay
                    ' purged.
                    If Not q.Execute("DELETE FROM " & table & " WHERE isDeleted<>0") Then
                        t.ReportText = q.LastException.Message
                        Return False
                    End If
                Next
            Next
            Return True
        End Function

    End Class

End Namespace
