Namespace SyvonixProcess

    ''' <summary>
    ''' A read-only, index-based view; Item is the default property, so collection(i) works.
    ''' </summary>
    Public Interface ITaskCollection
        Inherits IEnumerable
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal index As Integer) As ITask
    End Interface

End Namespace
