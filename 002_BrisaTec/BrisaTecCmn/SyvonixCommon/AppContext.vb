Imports System.Web
Imports SyvonixUsers

Namespace SyvonixCommon

    ''' <summary>
    ''' The context of the running program: its name, its settings and, on the web, the signed-in
    ''' sessions. A web session is found through the "SessionId" cookie, so it is known before
    ''' ASP.NET's own session state exists (BeginRequest).
    ''' </summary>
    Public Class AppContext

        Public Const SESSION_COOKIE As String = "SessionId"

        Private Shared _appName As String = ""
        Private Shared _isWeb As Boolean
        Private Shared ReadOnly _sessions As New Dictionary(Of String, UserSession)
        Private Shared ReadOnly _translations As New Dictionary(Of Integer, Translation)

        ''' <summary>A signed-in user's session.</summary>
        Public Class UserSession
            Public Id As String
            Public ConnectionKey As String
            Public User As User
            Public Right As Right
            Public LastActivity As Date
            Public SurveyId As Integer
            ''' <summary>The sign-in and the latest request of the session.</summary>
            Public Created, LastContact As Date
        End Class

        Private Shared _surveyId As Integer

        ''' <summary>Loads the shared settings file for the program named appName.</summary>
        Public Shared Sub LoadDefaultContext(ByVal appName As String, ByVal isWeb As Boolean)
            _appName = appName
            _isWeb = isWeb
            AppSettings.GetInstance().Reload()
            SyncLock _translations
                _translations.Clear()
            End SyncLock
        End Sub

        Public Shared ReadOnly Property ApplicationName As String
            Get
                Return _appName
            End Get
        End Property

        ''' <summary>The site's folder, ending with "\".</summary>
        Public Shared ReadOnly Property ApplicationPath As String
            Get
                Return AppSettings.GetInstance()(AppSettings.eKey.PhysicalAppPath)
            End Get
        End Property

        ''' <summary>The product version from the settings.</summary>
        Public Shared ReadOnly Property ApplicationVersion As Version
            Get
                Dim text As String = AppSettings.GetInstance()(AppSettings.eKey.ProductVersion)
                If text = "" Then Return GetType(AppContext).Assembly.GetName().Version
                Return New Version(text)
            End Get
        End Property

        ''' <summary>The folder under which the web site keeps the temporary files of its sessions.</summary>
        Public Shared Function GetTempRootDirectory() As String
            Return ApplicationPath & "Output\"
        End Function

        ''' <summary>The temporary folder of the current session (created when missing), ending with "\".</summary>
        Public Shared Function GetTempDirectory() As String
            Dim id As String = GetSessionId()
            Dim folder As String = GetTempRootDirectory() & If(id = "", "shared", id) & "\"
            Directory.CreateDirectory(folder)
            Return folder
        End Function

        ''' <summary>A new, unique file path in the session's temporary folder.</summary>
        Public Shared Function GetTempFile(ByVal extension As String) As String
            Return GetTempDirectory() & Guid.NewGuid().ToString("N") & "." & extension.TrimStart("."c)
        End Function

        ''' <summary>The site-relative URL ("/...") of a file under the site's folder.</summary>
        Public Shared Function GetPathAsUrl(ByVal physicalPath As String) As String
            Dim root As String = ApplicationPath.Replace("\", "/")
            Dim path As String = physicalPath.Replace("\", "/")
            If path.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then path = path.Substring(root.Length)
            Return "/" & path.TrimStart("/"c)
        End Function

        ''' <summary>Opens a session for a signed-in user and returns it.</summary>
        Public Shared Function CreateSession(ByVal user As User) As UserSession
            Return CreateSession(Guid.NewGuid().ToString("N"), user)
        End Function

        ''' <summary>Opens a session of that id for a user.</summary>
        Public Shared Function CreateSession(ByVal sessionId As String, ByVal user As User) As UserSession
            Dim session As New UserSession With {.Id = sessionId, .ConnectionKey = Guid.NewGuid().ToString("N"),
                .User = user, .Right = New Right(user.RightId), .LastActivity = Date.Now, .Created = Date.Now, .LastContact = Date.Now}
            SyncLock _sessions
                _sessions(session.Id) = session
            End SyncLock
            Return session
        End Function

        Public Shared Sub RemoveSession(ByVal sessionId As String)
            SyncLock _sessions
                _sessions.Remove(sessionId)
            End SyncLock
        End Sub

        ''' <summary>Signs out (with _sessions locked) the sessions idle for ActivityTimeOut minutes, without a request for
        ''' ConnexionTimeOut minutes or open for MaxSessionTimeOut minutes; 0 or no setting is no limit.</summary>
        Private Shared Sub RemoveExpiredSessions()
            Dim settings As AppSettings = AppSettings.GetInstance()
            Dim isOver = Function(since As Date, key As AppSettings.eKey) Converter.ToDouble(settings(key)) > 0 AndAlso Date.Now > since.AddMinutes(Converter.ToDouble(settings(key)))
            For Each session As UserSession In _sessions.Values.ToList()
                If isOver(session.LastActivity, AppSettings.eKey.ActivityTimeOut) OrElse isOver(session.LastContact, AppSettings.eKey.ConnexionTimeOut) OrElse
                   isOver(session.Created, AppSettings.eKey.MaxSessionTimeOut) Then _sessions.Remove(session.Id)
            Next
        End Sub

        ''' <summary>The session with that id, or with that connection key; Nothing when none.</summary>
        Public Shared Function FindSession(ByVal key As String, Optional ByVal byConnectionKey As Boolean = False) As UserSession
            SyncLock _sessions
                RemoveExpiredSessions()
                If byConnectionKey Then Return _sessions.Values.FirstOrDefault(Function(s) s.ConnectionKey = key)
                Dim session As UserSession = Nothing
                _sessions.TryGetValue(If(key, ""), session)
                Return session
            End SyncLock
        End Function

        ''' <summary>The open sessions.</summary>
        Public Shared Function GetSessions() As List(Of UserSession)
            SyncLock _sessions
                RemoveExpiredSessions()
                Return _sessions.Values.ToList()
            End SyncLock
        End Function

        Public Shared Function FindSessionOfUser(ByVal userId As Integer) As UserSession
            SyncLock _sessions
                RemoveExpiredSessions()
                Return _sessions.Values.FirstOrDefault(Function(s) s.User.Id = userId)
            End SyncLock
        End Function

        Private Shared Function CurrentSession() As UserSession
            If HttpContext.Current Is Nothing Then Return Nothing
            Dim cookie As HttpCookie = HttpContext.Current.Request.Cookies(SESSION_COOKIE)
            If cookie Is Nothing OrElse cookie.Value = "" Then Return Nothing
            Dim session As UserSession = FindSession(cookie.Value)
            If session IsNot Nothing Then session.LastContact = Date.Now
            Return session
        End Function

        ''' <summary>The current session's id, "" when no user is signed in.</summary>
        Public Shared Function GetSessionId() As String
            Dim session As UserSession = CurrentSession()
            Return If(session Is Nothing, "", session.Id)
        End Function

        Public Shared Function GetUser() As User
            Dim session As UserSession = CurrentSession()
            Return If(session Is Nothing, Nothing, session.User)
        End Function

        Public Shared Function GetUserId() As Integer
            Dim user As User = GetUser()
            Return If(user Is Nothing, 0, user.Id)
        End Function

        Public Shared Function GetRight() As Right
            Dim session As UserSession = CurrentSession()
            Return If(session Is Nothing, Nothing, session.Right)
        End Function

        ''' <summary>Reloads the current user, so that GetUser answers what was saved.</summary>
        Public Shared Sub RefreshSession()
            Dim session As UserSession = CurrentSession()
            If session Is Nothing Then Return
            session.User = New User(session.User.Id)
            session.Right = New Right(session.User.RightId)
        End Sub

        ''' <summary>The translation of the signed-in user's language, else English.</summary>
        Public Shared Function GetTranslation() As Translation
            Dim user As User = GetUser()
            Return GetTranslation(If(user Is Nothing OrElse user.LanguageId = 0, CInt(eLanguageId.eng_uk), user.LanguageId))
        End Function

        Public Shared Function GetTranslation(ByVal languageId As Integer) As Translation
            SyncLock _translations
                Dim translation As Translation = Nothing
                If Not _translations.TryGetValue(languageId, translation) Then
                    translation = New Translation(languageId)
                    _translations(languageId) = translation
                End If
                Return translation
            End SyncLock
        End Function

        ''' <summary>Makes the survey the current one of the session (of the program when not on the web).</summary>
        Public Shared Sub OpenSurvey(ByVal surveyId As Integer)
            Dim session As UserSession = CurrentSession()
            If session Is Nothing Then _surveyId = surveyId Else session.SurveyId = surveyId
        End Sub

        ''' <summary>The portfolio open in the session's context: no page opens one there, so 0 (none).</summary>
        Public Shared Function GetPortfolioId() As Integer
            Return 0
        End Function

        ''' <summary>The current survey, Nothing when none is open.</summary>
        Public Shared Function GetSurvey() As SyvonixSurvey.ISurvey
            Dim session As UserSession = CurrentSession()
            Dim id As Integer = If(session Is Nothing, _surveyId, session.SurveyId)
            Return If(id = 0, Nothing, SyvonixSurvey.SurveyFactory.GetSurvey(id))
        End Function

        ''' <summary>The analysis control of a survey.</summary>
        Public Shared Function GetBrisaTecCtrl(ByVal surveyId As Integer) As BRISATECCTRLLib.Analyse
            Return New BRISATECCTRLLib.Analyse With {.SurveyId = surveyId}
        End Function

        Public Shared Function GetIPAddress() As String
            If HttpContext.Current Is Nothing Then Return "127.0.0.1"
            Return HttpContext.Current.Request.UserHostAddress
        End Function

    End Class

End Namespace
