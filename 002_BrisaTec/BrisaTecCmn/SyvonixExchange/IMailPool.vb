Namespace SyvonixExchange

    ''' <summary>
    ''' Add queues destinations for an activity; Start sends everything queued.
    ''' </summary>
    Public Interface IMailPool
        Sub Add(ByVal destinations As String(), ByVal activityId As Integer)
        Sub Start()
    End Interface

End Namespace
