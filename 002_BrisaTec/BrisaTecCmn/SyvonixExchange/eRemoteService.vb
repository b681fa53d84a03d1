Namespace SyvonixExchange

    ''' <summary>The services that take remote commands; each listens on 127.0.0.1 at the port that the setting "Port_&lt;name&gt;" gives.</summary>
    Public Enum eRemoteService
        SyvonixServices
        Admin
        AVS
        AvTasksManager
        BrisaTec
        Scheduler
        SyvonixAnalysis
        AVDataGatherer
    End Enum

End Namespace
