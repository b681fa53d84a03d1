Imports Syvonix.Common
Imports SyvonixCommon
Imports SyvonixUsers

Namespace SyvonixExchange

    ''' <summary>
    ''' The session service, in the site's process: it checks logins (a disabled account is refused), locks an account for
    ''' LockDuration minutes after NumberOfAttempts wrong passwords, and keeps sessions active.
    ''' </summary>
    Public Class SessionComFactory

        ''' <summary>
        ''' Wrong-password counts per login, shared by every SessionCom in the process. Keys ignore
        ''' case, so "Admin" and "admin" share one count and one lock, and this dictionary also
        ''' serves as the lock object for both tables.
        ''' </summary>
        Private Shared ReadOnly _failures As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' The time until which a login is refused; an entry whose time has passed is not removed,
        ''' CanConnectUser simply ignores it.
        ''' </summary>
        Private Shared ReadOnly _lockedUntil As New Dictionary(Of String, Date)(StringComparer.OrdinalIgnoreCase)

        Private Class SessionCom
            Implements ISessionCom

            ''' <summary>
            ''' Code of the last outcome, reset to None on success; since GetClientSession makes a
            ''' new instance each call, it reflects only this instance's last CanConnectUser.
            ''' </summary>
            Private _exceptionNumber As Errors.eErrorCode = Errors.eErrorCode.None

            Public ReadOnly Property ExceptionNumber As Errors.eErrorCode Implements ISessionCom.ExceptionNumber
                Get
                    Return _exceptionNumber
                End Get
            End Property

            Public Function CanConnectUser(ByVal login As String, ByVal password As String) As Boolean Implements ISessionCom.CanConnectUser
                ' Appending "" turns a Nothing login into "", since Dictionary keys cannot be
                ' Nothing.
                login = login & ""
                ' One lock covers the lock check, the user lookup and the count update, so two
                ' concurrent wrong passwords for one login both count.
                SyncLock _failures
                    Dim lockedUntil As Date
                    ' The lock is checked before the user is looked up, so a locked login gets
                    ' Role_UserLocked even with the right password.
                    If _lockedUntil.TryGetValue(login, lockedUntil) AndAlso lockedUntil > Date.Now Then
                        _exceptionNumber = Errors.eErrorCode.Role_UserLocked
                        Return False
                    End If
                    Dim user As New User(User.FindByLogin(login))
                    ' Id 0 means no account was found; an unknown account and a disabled one get
                    ' the same code.
                    If user.Id = 0 OrElse user.IsDisabled Then
                        _exceptionNumber = Errors.eErrorCode.Role_UnknownUser
                        Return False
                    End If
                    If Not user.CheckPassword(password & "") Then
                        Dim settings As AppSettings = AppSettings.GetInstance()
                        ' Example: with NumberOfAttempts 3, the third wrong password makes count
                        ' 3, which locks the login for LockDuration minutes and clears the count,
                        ' so after the lock ends three more failures are needed.
                        Dim count As Integer = If(_failures.ContainsKey(login), _failures(login), 0) + 1
                        _failures(login) = count
                        Dim attempts As Integer = Converter.ToInt(settings(AppSettings.eKey.NumberOfAttempts))
                        ' An attempts setting of 0 or less turns locking off, while failures still
                        ' accumulate.
                        If attempts > 0 AndAlso count >= attempts Then
                            _lockedUntil(login) = Date.Now.AddMinutes(Converter.ToDouble(settings(AppSettings.eKey.LockDuration)))
                            _failures.Remove(login)
                        End If
                        _exceptionNumber = Errors.eErrorCode.Role_BadPassword
                        Return False
                    End If
                    ' A right password clears the failure count.
                    _failures.Remove(login)
                    _exceptionNumber = Errors.eErrorCode.None
                    Return True
                End SyncLock
            End Function

            Public Sub RemoveSession(ByVal sessionId As String) Implements ISessionCom.RemoveSession
                AppContext.RemoveSession(sessionId)
            End Sub

            Public Sub SetActivity(ByVal sessionId As String) Implements ISessionCom.SetActivity
                Dim session As AppContext.UserSession = AppContext.FindSession(sessionId)
                If session IsNot Nothing Then session.LastActivity = Date.Now
            End Sub

            ''' <summary>Lets the user of an open session, who confirms with his password, open a session as another user; gives its id, "" when refused.</summary>
            Public Function ConnectAsUser(ByVal sessionId As String, ByVal userId As String, ByVal password As String) As String Implements ISessionCom.ConnectAsUser
                Dim session As AppContext.UserSession = AppContext.FindSession(sessionId)
                Dim target As New User(Converter.ToInt(userId))
                ' Refused with "" when the session is unknown, the current user's password is
                ' wrong, or the target is unknown, deleted or disabled.
                If session Is Nothing OrElse Not session.User.CheckPassword(password) OrElse target.Id = 0 OrElse target.IsDeleted OrElse target.IsDisabled Then Return ""
                ' The id is a GUID in 32 hex digits without dashes; it is only returned here, not
                ' registered with AppContext.
                Return Guid.NewGuid().ToString("N")
            End Function

            Public Function GetSessions() As List(Of AppContext.UserSession) Implements ISessionCom.GetSessions
                Return AppContext.GetSessions()
            End Function
        End Class

        ''' <summary>
        ''' Set on the first qualifying call so later calls return without starting another
        ''' listener.
        ''' </summary>
        Private Shared _listening As Boolean

        ''' <summary>The session service; in the site, it also takes the Admin commands on Port_Admin (RemoveSession of the
        ''' sessIdx-th open session, ReloadSettings, RestartSessionManager: every session closes).</summary>
        Public Shared Function GetClientSession() As ISessionCom
            ' The listener starts only inside a web request and when Port_Admin is non-zero;
            ' otherwise the call just returns a session service.
            If Not _listening AndAlso Web.HttpContext.Current IsNot Nothing AndAlso Converter.ToInt(AppSettings.GetInstance().GetValue("Port_Admin")) <> 0 Then
                _listening = True
                Dim listener As IRemoteListener = RemoteFactory.GetRemoteListener(eRemoteService.Admin)
                AddHandler listener.OnReceipt, Sub(socket, message, parameters)
                                                   ' A snapshot of open sessions taken for each
                                                   ' message; sessIdx is a position in this list.
                                                   Dim sessions As List(Of AppContext.UserSession) = AppContext.GetSessions()
                                                   Select Case message
                                                       Case "RemoveSession"
                                                           Dim index As Integer = Converter.ToInt(parameters("sessIdx"))
                                                           ' An index outside the list is ignored.
                                                           If index >= 0 AndAlso index < sessions.Count Then AppContext.RemoveSession(sessions(index).Id)
                                                       Case "ReloadSettings"
                                                           AppSettings.GetInstance().Reload()
                                                       Case "RestartSessionManager"
                                                           ' Closes every session open at the time of the
                                                           ' message.
                                                           sessions.ForEach(Sub(session) AppContext.RemoveSession(session.Id))
                                                   End Select
                                               End Sub
                listener.Start()
            End If
            ' A new instance each call, so ExceptionNumber is per caller while the failure and
            ' lock tables are shared.
            Return New SessionCom()
        End Function

    End Class

End Namespace
