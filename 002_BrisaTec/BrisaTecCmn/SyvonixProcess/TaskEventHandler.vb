Namespace SyvonixProcess

    ''' <summary>
    ''' TasksPool raises its four events with the task being run.
    ''' </summary>
    Public Delegate Sub TaskEventHandler(ByVal task As ITask)

End Namespace
