Imports System.Threading
Imports SyvonixCommon
Imports SyvonixExchange
Imports SyvonixProcess

Public Class TasksTests

    Private Shared ReadOnly Folder As String = TestDatabase.Folder
    Private Shared ReadOnly Now As New Date(2026, 2, 10, 12, 0, 0) ' a Tuesday

    ''' <summary>
    ''' A Nothing last date means never run and is passed as 0. Both dates travel as OLE Automation
    ''' dates, with Now fixed so the expected results stay the same.
    ''' </summary>
    Private Shared Function NextOf(ByVal frequence As eTaskFrequence, ByVal last As Date, Optional ByVal day As Integer = 0, Optional ByVal weekDay As Integer = 0, Optional ByVal hour As Integer = 0, Optional ByVal minute As Integer = 0) As Date
        Dim p As New Periodicity With {.Frequence = frequence, .Day = day, .WeekDay = weekDay, .Hour = hour, .Minute = minute}
        Return Date.FromOADate(p.GetNext(If(last = Nothing, 0, last.ToOADate()), Now))
    End Function

    <Fact>
    Public Sub SchedulingRules()
        ' A default Periodicity gives 0, meaning no next run.
        Assert.Equal(0, New Periodicity().GetNext(0, Now))
        ' month: the day, or the month's last day when it has fewer
        Assert.Equal(New Date(2026, 2, 28, 8, 30, 0), NextOf(eTaskFrequence.EveryMonth, New Date(2026, 1, 31, 8, 30, 0), day:=31, hour:=8, minute:=30))
        ' With last run on 5 February at 08:00 and day 5, the next run is 5 March at 08:00.
        Assert.Equal(New Date(2026, 3, 5, 8, 0, 0), NextOf(eTaskFrequence.EveryMonth, New Date(2026, 2, 5, 8, 0, 0), day:=5, hour:=8))
        ' week: 0 is Sunday
        Assert.Equal(New Date(2026, 2, 15, 6, 0, 0), NextOf(eTaskFrequence.EveryWeek, New Date(2026, 2, 8, 6, 0, 0), weekDay:=0, hour:=6))
        ' day: a task not yet run today is due at today's time, even when past
        Assert.Equal(New Date(2026, 2, 10, 9, 15, 0), NextOf(eTaskFrequence.EveryDay, Nothing, hour:=9, minute:=15))
        ' A run at 09:15:02 today counts as today's run, so the next one is tomorrow at 09:15.
        Assert.Equal(New Date(2026, 2, 11, 9, 15, 0), NextOf(eTaskFrequence.EveryDay, New Date(2026, 2, 10, 9, 15, 2), hour:=9, minute:=15))
        ' hour: every Hour:Minute after the last run, one hour when 0, at once when never run
        Assert.Equal(New Date(2026, 2, 10, 13, 30, 0), NextOf(eTaskFrequence.EveryHour, New Date(2026, 2, 10, 11, 0, 0), hour:=2, minute:=30))
        Assert.Equal(New Date(2026, 2, 10, 12, 0, 0), NextOf(eTaskFrequence.EveryHour, New Date(2026, 2, 10, 11, 0, 0)))
        Assert.Equal(Now, NextOf(eTaskFrequence.EveryHour, Nothing))
    End Sub

    ''' <summary>A saved task; program is the command line of a launch task, which only the database holds.</summary>
    Private Shared Function NewTask(ByVal name As String, ByVal type As eTaskType, ByVal parameters As String, Optional ByVal failTaskId As Integer = 0, Optional ByVal program As String = "") As ITask
        ' Id 0 gives a new task. Save assigns the Id used for the reread.
        Dim t As ITask = TasksFactory.GetTask(0)
        t.Name = name
        t.Type = type
        t.Parameters = parameters
        t.FailTaskId = failTaskId
        Assert.True(t.Save())
        ' ProgramPath is written by SQL after Save, and the task is reloaded so the returned
        ' object carries it.
        QueryFactory.GetQuery().Execute("UPDATE AV_Tasks SET ProgramPath=? WHERE TaskId=?", program, t.Id)
        Return TasksFactory.GetTask(t.Id)
    End Function

    ''' <summary>Starts the task by hand and gives "success" or its report once its run has ended; whileRunning runs meanwhile.</summary>
    Private Shared Function RunByHand(ByVal t As ITask, Optional ByVal whileRunning As Action = Nothing) As String
        Dim result As String = Nothing
        Dim done As New ManualResetEvent(False)
        Dim pool As ITasksPool = TasksFactory.GetPool()
        ' Each handler checks the task id because the pool is shared. The result comes from
        ' OnSuccess or from OnError's report, and OnStop marks the end of the run.
        Dim onSuccess As TaskEventHandler = Sub(x) If x.Id = t.Id Then result = "success"
        Dim onError As TaskEventHandler = Sub(x) If x.Id = t.Id Then result = x.Report.ToString()
        Dim onStop As TaskEventHandler = Sub(x) If x.Id = t.Id Then done.Set()
        AddHandler pool.OnSuccess, onSuccess
        AddHandler pool.OnError, onError
        AddHandler pool.OnStop, onStop
        pool.StartTask(t)
        ' whileRunning is called right after StartTask, so it can observe the task mid-run.
        If whileRunning IsNot Nothing Then whileRunning()
        ' The wait is capped at 20 seconds, and the handlers are removed afterwards so later runs
        ' do not call into this closure.
        Assert.True(done.WaitOne(20000))
        RemoveHandler pool.OnSuccess, onSuccess
        RemoveHandler pool.OnError, onError
        RemoveHandler pool.OnStop, onStop
        Return result
    End Function

    <Fact>
    Public Sub TaskSavedLoadedAndDeleted()
        Dim chained As ITask = NewTask("chained", eTaskType.None, "")
        Dim t As ITask = NewTask("weekly", eTaskType.AdministrativTask, "Company;Survey", chained.Id)
        t.Periodicity.Frequence = eTaskFrequence.EveryWeek
        t.Periodicity.WeekDay = 3
        t.Periodicity.Hour = 22
        t.Periodicity.Minute = 45
        Assert.True(t.Save())
        Dim again As ITask = TasksFactory.GetTask(t.Id)
        Assert.Equal({"weekly", "Company;Survey"}, {again.Name, again.Parameters})
        Assert.Equal({3, 22, 45, chained.Id}, {again.Periodicity.WeekDay, again.Periodicity.Hour, again.Periodicity.Minute, again.FailTaskId})
        Assert.True(chained.Delete())
        ' Deleting the fail task resets FailTaskId to 0 in the task that pointed to it.
        Assert.Equal(0, TasksFactory.GetTask(t.Id).FailTaskId)
        ' A deleted task loads with Id 0.
        Assert.Equal(0, TasksFactory.GetTask(chained.Id).Id)
    End Sub

    <Fact>
    Public Sub FailedTaskIsRetriedThenChainsItsFailTask()
        ' Task type 12 gets two tries with no wait between them.
        QueryFactory.GetQuery().Execute("UPDATE AV_TaskType SET MaxTryCount=2, TryTime=0 WHERE TaskTypeId=12")
        Dim onFail As ITask = NewTask("on fail", eTaskType.None, "")
        Dim t As ITask = NewTask("failing", eTaskType.LaunchAcquisition, "", onFail.Id, "/bin/false")
        Dim events As New List(Of String)
        Dim done As New ManualResetEvent(False)
        Dim pool As ITasksPool = TasksFactory.GetPool()
        ' Events are added under SyncLock because the pool may raise them on other threads.
        Dim log As Action(Of String) = Sub(text)
                                           SyncLock events
                                               events.Add(text)
                                           End SyncLock
                                       End Sub
        Dim onStart As TaskEventHandler = Sub(x) log("start " & x.Name & If(x.IsResuming(), " resuming", ""))
        Dim onSuccess As TaskEventHandler = Sub(x)
                                                log("success " & x.Name)
                                                ' done is set on the first success, which is
                                                ' expected to come from the fail task.
                                                done.Set()
                                            End Sub
        Dim onError As TaskEventHandler = Sub(x) log("error " & x.Name)
        AddHandler pool.OnStart, onStart
        AddHandler pool.OnSuccess, onSuccess
        AddHandler pool.OnError, onError
        ' Unlike RunByHand, this test starts the pool, and the expected events show the retry and
        ' the fail task both run.
        pool.StartPool()
        pool.StartTask(t)
        Assert.True(done.WaitOne(20000))
        RemoveHandler pool.OnStart, onStart
        RemoveHandler pool.OnSuccess, onSuccess
        RemoveHandler pool.OnError, onError
        ' Two failing runs, the second flagged as resuming, are followed by the fail task starting
        ' and succeeding.
        Assert.Equal({"start failing", "error failing", "start failing resuming", "error failing", "start on fail", "success on fail"}, events.ToArray())
    End Sub

    <Fact>
    Public Sub RemoteCommandReachesTheListener()
        Dim settings As String = Environment.GetEnvironmentVariable("BRISATEC_SETTINGS")
        ' A random Scheduler port from 20000 to 29999 is added before the closing tag, and the
        ' settings are reloaded so the listener and the call both use it.
        File.WriteAllText(settings, File.ReadAllText(settings).Replace("</settings>", "<add key=""Port_Scheduler"" value=""" & New Random().Next(20000, 30000) & """/></settings>"))
        AppSettings.GetInstance().Reload()
        Dim received As String = Nothing
        Dim done As New ManualResetEvent(False)
        Dim listener As IRemoteListener = RemoteFactory.GetRemoteListener(eRemoteService.Scheduler)
        AddHandler listener.OnReceipt, Sub(s, message, parameters)
                                           received = message & "|" & String.Join("|", parameters.Select(Function(p) p.Key & ":" & p.Value.ToString()))
                                           done.Set()
                                       End Sub
        listener.Start()
        RemoteFactory.GetRemoteCall(eRemoteService.Scheduler).Call("StartEmailing", New HashList From {{"emailing", "3#a=1;b"}, {"taskId", 7}})
        Assert.True(done.WaitOne(5000))
        ' Parameters must arrive in the order they were added, with values as strings and the #, =
        ' and ; characters intact.
        Assert.Equal("StartEmailing|emailing:3#a=1;b|taskId:7", received)
    End Sub

    <Fact>
    Public Sub LaunchTaskSavedAgainByItsPageKeepsItsProgram()
        Dim t As ITask = NewTask("launch", eTaskType.LaunchAfterMapping, "", program:="/bin/sh -c ""exit 3""")
        ' Clearing Parameters and saving again must not drop the ProgramPath stored only in the
        ' database.
        t.Parameters = "" ' what TaskPropertiesIFrame saves for a type whose parameters TaskProperties does not show
        Assert.True(t.Save())
        ' The report names the program and its exit code 3, which shows the quoted command line
        ' was kept and run.
        Assert.Equal("/bin/sh ended with the code 3", RunByHand(TasksFactory.GetTask(t.Id)))
    End Sub

    <Fact>
    Public Sub TaskPageTicksTheStoredBins()
        Dim t As ITask = NewTask("purge", eTaskType.AdministrativTask, "Survey;Right")
        t.Periodicity.Frequence = eTaskFrequence.EveryMonth
        t.Periodicity.Day = 31
        Assert.True(t.Save())
        Dim page As New BrisaTec.TaskProperties()
        ' The page's state is reached by reflection on its non-public fields. LoadTask runs inside
        ' a request with no login.
        Dim field As Func(Of String, Reflection.FieldInfo) = Function(name) GetType(BrisaTec.TaskProperties).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        InRequest("", Sub()
                          field("m_nTaskId").SetValue(page, t.Id)
                          GetType(BrisaTec.TaskProperties).GetMethod("LoadTask", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(page, Nothing)
                      End Sub)
        ' Stored parameters "Survey;Right" tick the survey and right bins and leave companies
        ' unticked.
        Assert.Equal({"", " checked", " checked"}, {"m_strEmptyCompanies", "m_strEmptySurveys", "m_strEmptyRights"}.Select(Function(n) field(n).GetValue(page)).ToArray())
        Assert.Contains("<option selected value=""31"">", CStr(field("m_strEveryMonthOptions").GetValue(page)))
    End Sub

    <Fact>
    Public Sub RunningStateIsRecordedInTheTaskRow()
        ' sleep 1 keeps the task running long enough for whileRunning to read isRunning mid-run.
        Dim t As ITask = NewTask("long", eTaskType.LaunchBeforeMapping, "", program:="/bin/sleep 1")
        Dim recorded As Object = Nothing
        Assert.Equal("success", RunByHand(t, Sub()
                                                 Using dr As IDataReader = QueryFactory.GetQuery().GetReader("SELECT isRunning FROM AV_Tasks WHERE TaskId=?", t.Id)
                                                     dr.Read()
                                                     recorded = dr(0)
                                                 End Using
                                             End Sub))
        ' isRunning reads -1 while the task runs, and IsRunning is False once it has stopped.
        Assert.Equal(-1, recorded)
        Assert.False(TasksFactory.GetTask(t.Id).IsRunning)
        QueryFactory.GetQuery().Execute("UPDATE AV_Tasks SET isRunning=-1 WHERE TaskId=?", t.Id) ' as AVTasksManager's pool records it
        ' Writing -1 directly must make the loaded task report IsRunning.
        Assert.True(TasksFactory.GetTask(t.Id).IsRunning)
    End Sub

    <Fact>
    Public Sub NewTaskStopsAtTheRightsTaskLimit()
        Dim refused As ITask = TasksFactory.GetTask(0), saved As ITask = TasksFactory.GetTask(0)
        InRequest("analyst", Sub() Assert.False(refused.Save())) ' the analyst's right allows no scheduled task
        ' The refused task keeps Id 0 and records the limit message.
        Assert.Equal({"Max tasks save reached", "0"}, {refused.LastException.Message, refused.Id.ToString()})
        InRequest("admin", Sub() Assert.True(saved.Save()))
    End Sub

    <Fact>
    Public Sub ProgramEventGoesToTheEventViewerNotTheAuditReport()
        ' ClientDirectory points at Folder, where the report database and the Logs folder are
        ' read.
        AppSettings.GetInstance()(AppSettings.eKey.ClientDirectory) = Folder
        Dim count As Func(Of Object) = Function()
                                           Using dr As IDataReader = QueryFactory.GetQuery(Folder & "BrisaTecReport.mdb").GetReader("SELECT COUNT(*) FROM Events")
                                               dr.Read()
                                               Return dr(0)
                                           End Using
                                       End Function
        Dim before As Object = count()
        SyvonixLogs.LogEvent.AddEvent(SyvonixLogs.LogEvent.eType.Warning, "title", "text", "source", 0, "AVTasksManager")
        ' The event count in the report database must not change.
        Assert.Equal(before, count())
        Dim log As New Xml.XmlDocument()
        log.Load(Folder & "Logs/" & Date.Now.ToString("yyyyMMdd") & "_TraceLog.xml")
        Dim item As Xml.XmlElement = CType(log.DocumentElement.FirstChild, Xml.XmlElement)
        ' The first entry of today's trace log holds the title, 2 for a warning, and the source
        ' prefixed with the program name.
        Assert.Equal({"title", "2", "AVTasksManager: source"}, {item.GetAttribute("c"), item.GetAttribute("t"), item.GetAttribute("s")})
    End Sub

End Class
