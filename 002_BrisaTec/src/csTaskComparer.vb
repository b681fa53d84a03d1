''' <summary>
''' Orders task pool items so the earliest scheduled one comes first: first by DayOfExecution, then
''' by HourOfExecution, and on an exact time tie by Name through String.Compare. Both arguments are
''' cast to csTasksPoolItem, so comparing any other object raises a cast error.
''' </summary>
Public Class csTaskComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim task1 As csTasksPoolItem
        Dim task2 As csTasksPoolItem

        task1 = CType(x, csTasksPoolItem)
        task2 = CType(y, csTasksPoolItem)


        'Compare the day of execution
        If task1.DayOfExecution < task2.DayOfExecution Then
            Return -1
        ElseIf task1.DayOfExecution > task2.DayOfExecution Then
            Return 1
        End If

        If task1.HourOfExecution < task2.HourOfExecution Then
            Return -1
        ElseIf task1.HourOfExecution > task2.HourOfExecution Then
            Return 1
        ElseIf task1.HourOfExecution = task2.HourOfExecution Then
            Return String.Compare(task1.Name, task2.Name)
        End If

    End Function

End Class
