Namespace SyvonixExchange

    ''' <summary>
    ''' Start listens in the background; OnReceipt fires once for each received command line.
    ''' </summary>
    Public Interface IRemoteListener
        Event OnReceipt As ReceptionEventHandler
        Sub Start()
    End Interface

End Namespace
