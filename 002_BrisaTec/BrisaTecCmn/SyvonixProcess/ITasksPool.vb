Namespace SyvonixProcess

    Public Interface ITasksPool
        ''' <summary>
        ''' Start, stop, success and error notifications, all sharing the TaskEventHandler
        ''' signature.
        ''' </summary>
        Event OnStart As TaskEventHandler
        Event OnStop As TaskEventHandler
        Event OnSuccess As TaskEventHandler
        Event OnError As TaskEventHandler
        Sub StartPool()
        Sub StartTask(ByVal task As ITask)
    End Interface

End Namespace
