Public Class csTasksPool
    'A ne pas oublier le refresh de la liste  voir RefreshPool
    Private m_arrTasksPool() As csTasksPoolItem
    Private m_nTasksCount As Integer = 0  'gere si jamais il y avait un shared new (probleme statup)
    Private m_LastDate As DateTime 'Sert a regarder si on est passé a un nouveau jour, si dans ce cas il faut recharger les taches quotidiennes
    Private Const cTimeOutInMs As Double = 5000
    Private Const cTimeOutInMsToRefresh As Double = 30 * 60 * 1000
    Private WithEvents m_MyTimeToListenTasks As New Timers.Timer(cTimeOutInMs)      'lecture dans la pool de taches
    Private WithEvents m_MyTimeToRefreshPool As New Timers.Timer(cTimeOutInMsToRefresh)        'rafraichir la pool     


    Private m_MySurveyCollection As SyvonixSurvey.ISurveyCollection = SyvonixSurvey.SurveyFactory.GetCollection
    Private m_MyMailingPool As csEmailPool = Nothing
    Private ReadOnly m_PoolLock As New Object

    Public Sub New(ByRef MailingPool As csEmailPool)
        MyBase.New()
        m_MyMailingPool = MailingPool
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return m_nTasksCount
        End Get
    End Property

    Default Public ReadOnly Property Tasks(ByVal Index As Integer) As csTasksPoolItem
        Get
            Return m_arrTasksPool(Index)
        End Get
    End Property

    Public ReadOnly Property MailingPool() As csEmailPool
        Get
            Return m_MyMailingPool
        End Get
    End Property
    Private Sub m_MyTimeToRefreshPool_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_MyTimeToRefreshPool.Elapsed
        RefreshPool()
    End Sub

    Private Sub InitPoolOfTasks()
        If m_nTasksCount > 0 Then 'gere si jamais il y avait un shared new (probleme statup)
            ClearPool()
        End If

        InitTasksOfEveryMonth() ' une des taches quotidiennes 
        InitTasksOfEveryWeek() ' une des taches quotidiennes
        InitTasksOfEveryDay() ' une des taches quotidiennes
        InitTasksOfEveryHour()
        SortPool()
    End Sub

    Private Sub InitTasksOfEveryMonth()
        Dim strSqlQuery As String = ""

        strSqlQuery = "SELECT TaskId, EveryType, EveryValue, LatestStarting, isDisabled FROM AV_Tasks " & _
                        " WHERE EveryType=" & CStr(csTasks.eEveryType.Month) & " AND EveryValue=" & System.DateTime.Now.Day & _
                        " AND LatestStarting<" & mdUsefull.GetAbsoluteNumber(System.DateTime.Now.ToOADate()) & _
                        " AND isDisabled=0;"
        AddInTaskWithSqlQuery(strSqlQuery)
    End Sub

    Private Sub InitTasksOfEveryWeek()
        Dim strSqlQuery As String = ""

        strSqlQuery = "SELECT TaskId, EveryType, EveryValue, LatestStarting, isDisabled  FROM AV_Tasks " & _
         " WHERE EveryType=" & CStr(csTasks.eEveryType.Week) & " AND EveryValue=" & CInt(System.DateTime.Now.DayOfWeek) & _
         " AND LatestStarting<" & mdUsefull.GetAbsoluteNumber(System.DateTime.Now.ToOADate()) & _
         " AND isDisabled=0;"
        AddInTaskWithSqlQuery(strSqlQuery)
    End Sub

    Private Sub InitTasksOfEveryDay()
        Dim strSqlQuery As String = ""

        strSqlQuery = "SELECT TaskId, EveryType, LatestStarting, isDisabled  FROM AV_Tasks " & _
                    " WHERE EveryType=" & CStr(csTasks.eEveryType.Day) & _
                    " AND LatestStarting<" & mdUsefull.GetAbsoluteNumber(System.DateTime.Now.ToOADate()) & _
                    " AND isDisabled=0;"
        AddInTaskWithSqlQuery(strSqlQuery)
    End Sub

    Private Sub InitTasksOfEveryHour()
        Dim strSqlQuery As String = ""

        ' Hourly jobs have no LatestStarting filter; their timing comes only from the rescheduling
        ' in AddTask.
        strSqlQuery = "SELECT TaskId, EveryType, isDisabled  FROM AV_Tasks " & _
                    " WHERE EveryType=" & CStr(csTasks.eEveryType.Hour) & _
                    " AND isDisabled=0;"
        AddInTaskWithSqlQuery(strSqlQuery)
    End Sub

    Private Sub AddInTaskWithSqlQuery(ByVal SqlQuery As String)
        Dim Query As SyvonixDAL.Query = SyvonixDAL.QueryFactory.GetQuery
        Dim myDataReader As IDataReader = Query.GetReader(SqlQuery)
        If Not IsNothing(myDataReader) Then
            While myDataReader.Read
                Me.AddTask(New csTasksPoolItem(CInt(myDataReader("TaskId")), Me))
            End While
            myDataReader.Close()
        End If
    End Sub

    Private Sub AddTask(ByVal Task As csTasksPoolItem)
        Dim oGroup As SyvonixUsers.Group
        Dim oUser As SyvonixUsers.User
        Dim oSurvey As SyvonixSurvey.ISurvey

        ' Duplicates are skipped by Id. This matters because retrying and hourly tasks stay in the
        ' pool across reloads.
        If Not IsInPool(Task) Then
            'Vérify if the task is in time ( for trial )
            If Task.UserId Then
                oUser = New SyvonixUsers.User(Task.UserId)
                If oUser.IsDeleted Then Exit Sub
                oGroup = New SyvonixUsers.Group(oUser.GroupId)
                If oGroup.LicenceExpiration Then
                    If oGroup.LicenceExpiration <= GetAbsoluteNumber(Date.Now.ToOADate) Then Exit Sub
                End If
            End If
            If Task.SurveyId Then
                oSurvey = SyvonixSurvey.SurveyFactory.GetSurvey(Task.SurveyId)
                If IsNothing(oSurvey) Then Exit Sub
                If oSurvey.IsDeleted Then Exit Sub
            End If

            ReDim Preserve m_arrTasksPool(m_nTasksCount)
            m_arrTasksPool(m_nTasksCount) = Task
            m_nTasksCount += 1
        End If
    End Sub
    Private Sub AddTask(ByVal Task As csTasksPoolItem, ByVal IntervalInMinutes As Integer, ByVal isError As Boolean)
        Dim dtExecution As DateTime
        Dim dblOADateTime As Double

        ' Only the day of month and the time of day are kept. For example, 23:50 plus 20 minutes
        ' gives the next day and 00:10.
        dtExecution = DateAdd(DateInterval.Minute, IntervalInMinutes, System.DateTime.Now)

        dblOADateTime = ToOATime(CStr(dtExecution.Hour) & ":" & CStr(dtExecution.Minute) & ":" & CStr(dtExecution.Second))
        If isError Then
            Task.ActualNumberOfAttempts += 1
        Else
            Task.ActualNumberOfAttempts = 0
        End If
        Task.DayOfExecution = dtExecution.Day
        Task.HourOfExecution = dblOADateTime
        AddTask(Task)


        If isError Then
            RaiseEvent TaskChangeStatus(Task, eStatus.AddInErrorPool)
        End If
        SortPool()
    End Sub
    Private Function IsInPool(ByVal Task As csTasksPoolItem) As Boolean
        Dim nIndex As Integer

        For nIndex = 0 To m_nTasksCount - 1
            If m_arrTasksPool(nIndex).Id = Task.Id Then
                Return True
            End If
        Next nIndex
    End Function
    ''' <summary>
    ''' Deleting shifts the later items down, so the scan restarts after each removal. Retrying
    ''' tasks (attempts above 0) and unchanged hourly tasks survive; everything else is dropped and
    ''' reloaded from AV_Tasks.
    ''' </summary>
    Private Sub ClearPool()
        Dim nIndex As Integer

        For nIndex = 0 To m_nTasksCount - 1
            If m_arrTasksPool(nIndex).ActualNumberOfAttempts = 0 Then
                If m_arrTasksPool(nIndex).EveryType <> csTasks.eEveryType.Hour Then
                    DeleteTask(nIndex)
                    ClearPool()
                    Exit Sub
                Else
                    If m_arrTasksPool(nIndex).HasChange Then
                        DeleteTask(nIndex)
                        ClearPool()
                        Exit Sub
                    End If
                End If
            End If
            If m_arrTasksPool(nIndex).HasChange Then
                DeleteTask(nIndex)
                ClearPool()
                Exit Sub
            End If
        Next nIndex
    End Sub

    Private Sub DeleteTask(ByVal Index As Integer)
        Dim nIndex As Integer

        ' Index must be below m_nTasksCount. Removing the last item resizes the array to zero
        ' length.
        For nIndex = Index To m_nTasksCount - 2
            m_arrTasksPool(nIndex) = m_arrTasksPool(nIndex + 1)
        Next nIndex
        ReDim Preserve m_arrTasksPool(m_nTasksCount - 2)
        m_nTasksCount -= 1
    End Sub

    Private Sub SortPool()
        ' The array stays Nothing until the first task is added, so it is only sorted when it
        ' holds tasks.
        If m_nTasksCount > 0 Then 'gere si jamais il y avait un shared new (probleme statup)
            Array.Sort(m_arrTasksPool, New csTaskComparer)
        End If
        RaiseEvent Refresh()
    End Sub

    Private Sub m_MyTimeToListenTasks_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_MyTimeToListenTasks.Elapsed
        ListenTasks()
    End Sub

    Private Sub ListenTasks()
        SyncLock m_PoolLock
            ListenTasksLocked()
        End SyncLock
    End Sub

    Private Sub ListenTasksLocked()
        If ShouldExecuteTask() Then
            Dim task As csTasksPoolItem = m_arrTasksPool(0)
            ' The task is removed before it runs, so a failure can only put it back through
            ' TreatTaskError or the hourly reschedule.
            DeleteTask(0)
            ExecuteTask(task)
        End If
        ' m_LastDate is only set in StartListen, so crossing midnight triggers one reload of the
        ' day's monthly, weekly and daily jobs.
        If m_LastDate.Day <> Date.Now.Day Then
            'mettre à jour la todayspool journaliere
            RefreshPool()
        End If
    End Sub

    Private Function ShouldExecuteTask() As Boolean
        Dim strTime As String
        If m_nTasksCount = 0 Then Return False
        If IsNothing(m_arrTasksPool(0)) Then Return False
        Dim task As csTasksPoolItem = m_arrTasksPool(0)
        strTime = CStr(System.DateTime.Now.Hour) & ":" & CStr(System.DateTime.Now.Minute) & ":" & CStr(System.DateTime.Now.Second)
        ' Only the head is checked, so this depends on SortPool having run after every insertion.
        ' The time string is not padded (for example "9:5:3"). A day other than today or tomorrow
        ' has passed (listening was stopped over it), so that task is due at once.
        If (System.DateTime.Now.Day = task.DayOfExecution And task.HourOfExecution <= ToOATime(strTime)) Or (System.DateTime.Now.Day <> task.DayOfExecution And System.DateTime.Now.AddDays(1).Day <> task.DayOfExecution) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub ExecuteTask(ByVal Task As csTasksPoolItem)
        Dim bResult As Boolean

        RaiseEvent TaskChangeStatus(Task, eStatus.Started)
        ' Timers stop while the task runs. StartListen afterwards reloads the pool, and the direct
        ' ListenTasks call picks up the next due task without waiting for the timer.
        StopListen()
        bResult = Task.Execute(False) ' asynchrone , on rend la main meme si process Has Exited mais s'il y a erreur on doit reaiguiller
        If Not (bResult) Then
            RaiseEvent TaskChangeStatus(Task, eStatus.ErrorDuringProcess)
            TreatTaskError(Task)
        ElseIf bResult = True Then
            RaiseEvent TaskChangeStatus(Task, eStatus.Success)
            If Task.TaskIdWhenSuccess Then
                ' Follow-up tasks run immediately and recursively, with their own status events
                ' and chaining.
                ExecuteTask(New csTasksPoolItem(Task.TaskIdWhenSuccess, Me))
            End If
            ' Hourly tasks are rescheduled EveryValue minutes from now with the attempt counter
            ' reset. Other types come back only through the queries.
            If Task.EveryType = csTasks.eEveryType.Hour Then 'soit on la remet directement dans la pool si c'est un every Hour
                AddTask(Task, Task.EveryValue, False)
            End If
        End If
        SortPool()
        StartListen()
        ListenTasks()
    End Sub

    Private Sub TreatTaskError(ByVal Task As csTasksPoolItem)
        Dim TaskType As New csTasksType(CInt(Task.Type))
        ' MaxAttempts 0 means there is never a retry, and the failure task runs at once.
        If TaskType.MaxAttempts = 0 Then 'si il on ne repete jamais cette tache et qu'ily a erreur alors executer le process when failed
            If Task.TaskIdWhenFailed Then
                'on execute la tache en cas d'erreur 
                ExecuteTask(New csTasksPoolItem(Task.TaskIdWhenFailed, Me))
            End If
            If Task.EveryType = csTasks.eEveryType.Hour Then 'soit on la remet directement dans la pool si c'est un every Hour
                AddTask(Task, Task.EveryValue, False)
            End If
        Else 'on ne be depasse pas encore le max
            'ou bien ca n'a jamais ete consideré comme une erreur alors qu'elle doit l'etre eternellement
            If Task.ActualNumberOfAttempts >= TaskType.MaxAttempts Then
                If Task.TaskIdWhenFailed Then
                    ExecuteTask(New csTasksPoolItem(Task.TaskIdWhenFailed, Me))
                End If
                If Task.EveryType = csTasks.eEveryType.Hour Then 'soit on la remet directement dans la pool si c'est un every Hour
                    AddTask(Task, Task.EveryValue, False)
                End If
            Else 'on rajoute la tache dans la pool car on a pas depassé le max
                ' Retries go back into the pool TimeOutInMinutes from now with the attempt counter
                ' increased. ClearPool keeps them when listening restarts.
                AddTask(Task, TaskType.TimeOutInMinutes, True)
            End If
        End If
    End Sub

    Public Enum eStatus
        None = 0
        Started = 1
        Success = 2
        ErrorDuringProcess = 3
        AddInErrorPool = 4
    End Enum

    Public Sub StartListen()
        SyncLock m_PoolLock
            m_LastDate = Date.Now
            InitPoolOfTasks()
        End SyncLock


        m_MyTimeToListenTasks.Start()
        m_MyTimeToRefreshPool.Start()
    End Sub
    Public Sub StopListen()
        m_MyTimeToListenTasks.Stop()
        m_MyTimeToRefreshPool.Stop()
    End Sub
    Public Sub StartTask(ByVal TaskId As Integer)
        Dim Task As New csTasksPoolItem(TaskId, Me)
        Dim TaskWhenSuccess As csTasksPoolItem

        RaiseEvent TaskChangeStatus(Task, eStatus.Started)
        ' A manual run is not taken from the pool. A failure here is neither retried nor chained
        ' to the failure task.
        If Not (Task.Execute(False)) Then
            RaiseEvent TaskChangeStatus(Task, eStatus.ErrorDuringProcess)
            RaiseEvent Refresh()
            Exit Sub
        Else
            RaiseEvent TaskChangeStatus(Task, eStatus.Success)
            'on execute la tache en cas de succes
            If Task.TaskIdWhenSuccess Then
                TaskWhenSuccess = New csTasksPoolItem(Task.TaskIdWhenSuccess, Me)
                ' The chained task goes through ExecuteTask, which restarts listening afterwards.
                SyncLock m_PoolLock
                    ExecuteTask(TaskWhenSuccess)
                End SyncLock
            End If
            RaiseEvent Refresh()
        End If
    End Sub
    Public Sub RefreshPool()
        StopListen()
        StartListen()
    End Sub

    Public Event Refresh()
    Public Event TaskChangeStatus(ByVal Task As csTasksPoolItem, ByVal Status As eStatus)
End Class
