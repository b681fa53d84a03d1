Namespace SyvonixExchange

    ''' <summary>
    ''' Servers read by position through the default Item, with Count giving their number.
    ''' </summary>
    Public Interface IServerCollection
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal index As Integer) As IServer
    End Interface

End Namespace
