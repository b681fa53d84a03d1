Namespace SyvonixProcess

    Public Class TasksFactory

        Private Shared _pool As TasksPool

        ''' <summary>The task of that id; a new task (Id 0) when there is none.</summary>
        Public Shared Function GetTask(ByVal id As Integer) As ITask
            Return New Task(id)
        End Function

        Public Shared Function GetCollection() As ITaskCollection
            Return New TaskCollection()
        End Function

        ''' <summary>The scheduler of this process.</summary>
        Public Shared Function GetPool() As ITasksPool
            If _pool Is Nothing Then _pool = New TasksPool()
            Return _pool
        End Function

    End Class

End Namespace
