Namespace SyvonixExchange

    ''' <summary>
    ''' A server record. RemoteFactory's calls take their ports from it for two services: the AVS
    ''' port from BrisaTecServer and the AvTasksManager port from AVTasksManager.
    ''' </summary>
    Public Interface IServer
        ReadOnly Property Id As Integer
        ReadOnly Property Name As String
        Property Description As String
        Property IPAddress As String
        Property Type As Integer
        Property BrisaTecWebSiteMode As eBrisaTecWebSiteMode
        Property DisableSurveyBrowsing As Boolean
        Property ServerReferenceId As Integer
        ReadOnly Property BrisaTecServer As ServerComponent
        ReadOnly Property AVTasksManager As ServerComponent
        ReadOnly Property BrisaTecManager As ServerComponent
        ReadOnly Property LastException As Exception
        Function Save() As Boolean
        Function GetSurveysCount() As Integer
    End Interface

End Namespace
