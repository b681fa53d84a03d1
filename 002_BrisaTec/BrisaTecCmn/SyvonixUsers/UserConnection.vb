Imports System.Web
Imports SyvonixCommon
Imports SyvonixExchange

Namespace SyvonixUsers

    ''' <summary>
    ''' Signs a user in: checks the login with the session service, opens the session, writes the
    ''' session cookies (SessionId, UsrCook, SryCook, __AntiCsrfToken), raises OnConnection and
    ''' sends the browser to the landing page.
    ''' </summary>
    Public Class UserConnection

        Public Enum ConnectionType
            SessionId
            ConnectionKey
        End Enum

        Public Event OnConnection(ByVal sender As Object, ByVal e As EventArgs)

        Private ReadOnly _landingUrl As String
        Private ReadOnly _translation As Translation
        Public ReadOnly Property LastException As Exception

        Public Sub New(ByVal landingUrl As String, ByVal translation As Translation, ByVal relPathToRoot As String)
            _landingUrl = landingUrl
            _translation = translation
        End Sub

        ''' <summary>Signs in with a login and a password; force closes the user's other sessions, which DisallowConcurrentUsers otherwise refuses.</summary>
        Public Function Connect(ByVal login As String, ByVal password As String, ByVal force As Boolean) As Boolean
            Dim sessionCom As ISessionCom = SessionComFactory.GetClientSession()
            If Not sessionCom.CanConnectUser(login, password) Then
                Dim key As String = If(sessionCom.ExceptionNumber = Syvonix.Common.Errors.eErrorCode.Role_UserLocked, "MsgUserLocked", "MsgBadLoginOrPassword")
                _LastException = New Exception(_translation(key))
                Return False
            End If
            Dim user As New User(User.FindByLogin(login))
            If Not CloseOtherSessions(user, "", force) Then Return False
            Open(AppContext.CreateSession(user), "")
            Return True
        End Function

        ''' <summary>Joins an open session, found by its id or by its connection key; forceLogout closes the user's other sessions.</summary>
        Public Function Connect(ByVal type As ConnectionType, ByVal key As String, ByVal forceLogout As Boolean, ByVal sryToken As String) As Boolean
            Dim session As AppContext.UserSession = AppContext.FindSession(key, type = ConnectionType.ConnectionKey)
            If session Is Nothing Then
                _LastException = New Exception(_translation("MsgSessionExpired"))
                Return False
            End If
            If Not CloseOtherSessions(session.User, session.Id, forceLogout) Then Return False
            Open(session, sryToken)
            Return True
        End Function

        ''' <summary>Forced, closes the user's sessions but keepId; else, when concurrent users are disallowed, refuses a user who has one.</summary>
        Private Function CloseOtherSessions(ByVal user As User, ByVal keepId As String, ByVal force As Boolean) As Boolean
            Dim others As List(Of AppContext.UserSession) = AppContext.GetSessions().FindAll(Function(s) s.User.Id = user.Id AndAlso s.Id <> keepId)
            If force Then
                others.ForEach(Sub(s) AppContext.RemoveSession(s.Id))
            ElseIf others.Count > 0 AndAlso DisallowsConcurrentUsers(user) Then
                _LastException = New Exception(_translation("MsgUserAlreadyConnected"))
                Return False
            End If
            Return True
        End Function

        ''' <summary>The user's group decides when it says No (0) or Yes (1); at Default (-1) the setting DisallowConcurrentUsers does.</summary>
        Private Shared Function DisallowsConcurrentUsers(ByVal user As User) As Boolean
            Select Case New Group(user.GroupId).DisableConcurrentUsers
                Case 0 : Return False
                Case 1 : Return True
            End Select
            Return Converter.ToBoolean(AppSettings.GetInstance()(AppSettings.eAJAXKey.DisallowConcurrentUsers))
        End Function

        ''' <summary>There is no directory here: no Windows account signs in.</summary>
        Public Function ConnectWithActiveDirectory(ByVal user As System.Security.Principal.IPrincipal) As Boolean
            Return False
        End Function

        Private Sub Open(ByVal session As AppContext.UserSession, ByVal sryToken As String)
            Dim response As HttpResponse = HttpContext.Current.Response
            response.Cookies.Add(New HttpCookie(AppContext.SESSION_COOKIE, session.Id))
            response.Cookies.Add(New HttpCookie("UsrCook", session.User.Id.ToString()))
            response.Cookies.Add(New HttpCookie("SryCook", sryToken & ""))
            response.Cookies.Add(New HttpCookie(WebAppHelper.CSRF_NAME, Guid.NewGuid().ToString("N")))
            RaiseEvent OnConnection(Me, EventArgs.Empty)
            response.Redirect(_landingUrl, False)
        End Sub

        ''' <summary>A posted form must carry the token of the __AntiCsrfToken cookie; a post without that cookie is refused too.</summary>
        Public Shared Sub ValidateCSRF()
            Dim request As HttpRequest = HttpContext.Current.Request
            Dim cookie As HttpCookie = request.Cookies(WebAppHelper.CSRF_NAME)
            If cookie Is Nothing OrElse cookie.Value = "" OrElse request.Form(WebAppHelper.CSRF_NAME) <> cookie.Value Then
                Throw New HttpException(403, "The anti-forgery token of the form is missing or wrong.")
            End If
        End Sub

    End Class

End Namespace
