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

        ''' <summary>Signs in with a login and a password; force closes the user's other sessions.</summary>
        Public Function Connect(ByVal login As String, ByVal password As String, ByVal force As Boolean) As Boolean
            Dim sessionCom As ISessionCom = SessionComFactory.GetClientSession()
            If Not sessionCom.CanConnectUser(login, password) Then
                Dim key As String = If(sessionCom.ExceptionNumber = Syvonix.Common.Errors.eErrorCode.Role_UserLocked, "MsgUserLocked", "MsgBadLoginOrPassword")
                _LastException = New Exception(_translation(key))
                Return False
            End If
            Dim user As New User(User.FindByLogin(login))
            If force Then
                Dim other As AppContext.UserSession = AppContext.FindSessionOfUser(user.Id)
                While other IsNot Nothing
                    AppContext.RemoveSession(other.Id)
                    other = AppContext.FindSessionOfUser(user.Id)
                End While
            End If
            Open(AppContext.CreateSession(user), "")
            Return True
        End Function

        ''' <summary>Joins an open session, found by its id or by its connection key.</summary>
        Public Function Connect(ByVal type As ConnectionType, ByVal key As String, ByVal forceLogout As Boolean, ByVal sryToken As String) As Boolean
            Dim session As AppContext.UserSession = AppContext.FindSession(key, type = ConnectionType.ConnectionKey)
            If session Is Nothing Then
                _LastException = New Exception(_translation("MsgSessionExpired"))
                Return False
            End If
            Open(session, sryToken)
            Return True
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

        ''' <summary>A posted form must carry the token of the __AntiCsrfToken cookie; before that cookie exists nothing is checked.</summary>
        Public Shared Sub ValidateCSRF()
            Dim request As HttpRequest = HttpContext.Current.Request
            Dim cookie As HttpCookie = request.Cookies(WebAppHelper.CSRF_NAME)
            If cookie Is Nothing OrElse cookie.Value = "" Then Return
            If request.Form(WebAppHelper.CSRF_NAME) <> cookie.Value Then
                Throw New HttpException(403, "The anti-forgery token of the form is missing or wrong.")
            End If
        End Sub

    End Class

End Namespace
