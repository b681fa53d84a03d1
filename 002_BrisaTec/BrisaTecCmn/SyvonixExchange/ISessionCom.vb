Imports Syvonix.Common

Namespace SyvonixExchange

    Public Interface ISessionCom
        Function CanConnectUser(ByVal login As String, ByVal password As String) As Boolean
        ReadOnly Property ExceptionNumber As Errors.eErrorCode
        Sub RemoveSession(ByVal sessionId As String)
        Sub SetActivity(ByVal sessionId As String)
    End Interface

End Namespace
