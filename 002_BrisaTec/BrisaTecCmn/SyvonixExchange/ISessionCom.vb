Imports Syvonix.Common

Namespace SyvonixExchange

    ''' <summary>
    ''' Sessions are addressed by their string id throughout. CanConnectUser checks a login and
    ''' password, and ExceptionNumber carries a code from Errors.eErrorCode.
    ''' </summary>
    Public Interface ISessionCom
        Function CanConnectUser(ByVal login As String, ByVal password As String) As Boolean
        ReadOnly Property ExceptionNumber As Errors.eErrorCode
        Sub RemoveSession(ByVal sessionId As String)
        Sub SetActivity(ByVal sessionId As String)
        Function ConnectAsUser(ByVal sessionId As String, ByVal userId As String, ByVal password As String) As String
        Function GetSessions() As List(Of SyvonixCommon.AppContext.UserSession)
    End Interface

End Namespace
