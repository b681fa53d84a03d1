Imports SyvonixDAL

Namespace SyvonixProcess

    ''' <summary>Every task, by name.</summary>
    Friend Class TaskCollection
        Inherits List(Of ITask)
        Implements ITaskCollection

        ''' <summary>
        ''' Each construction runs a fresh query, so the list holds the tasks as they are stored at
        ''' that moment, in Name order.
        ''' </summary>
        Public Sub New()
            Dim dr As IDataReader = QueryFactory.GetQuery().GetReader("SELECT * FROM AV_Tasks ORDER BY Name")
            ' When no reader comes back, the collection stays empty and is not an error.
            If dr Is Nothing Then Return
            Using dr
                While dr.Read()
                    Add(New Task(dr))
                End While
            End Using
        End Sub

        ''' <summary>
        ''' Count and Item expose the list through ITaskCollection.
        ''' </summary>
        Public Overloads ReadOnly Property Count As Integer Implements ITaskCollection.Count
            Get
                Return MyBase.Count
            End Get
        End Property

        Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As ITask Implements ITaskCollection.Item
            Get
                Return MyBase.Item(index)
            End Get
        End Property

        ''' <summary>
        ''' The non-generic enumerator forwards to the list's own enumerator.
        ''' </summary>
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
