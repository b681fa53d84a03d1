Imports System.Net
Imports System.Net.Sockets
Imports System.Web
Imports SyvonixCommon
Imports SyvonixUsers

''' <summary>Anti-forgery check, disabled accounts, session time-outs and concurrent sign-ins, the session manager's restart,
''' the seeded server row and dates, as Global.asax, Authentificate.aspx, sessionsmanagement.aspx and About.aspx run them.</summary>
Public Class AccountSessionTests

    ''' <summary>
    ''' Root folder of the test databases, which SeededServerRowBearsTheNameOfThisMachine lays out
    ''' afresh under a server/ subfolder.
    ''' </summary>
    Private Shared ReadOnly Folder As String = TestDatabase.Folder

    <Fact>
    Public Sub PostWithoutTheTokenCookieIsRefused()
        ' The request for the password page is built with an empty second argument, and
        ' ValidateCSRF is expected to reject it by throwing HttpException with status 403.
        HttpContext.Current = TestDatabase.NewRequest("http://127.0.0.1/Pages/Account/UserPassword.aspx", "")
        Try
            Assert.Equal(403, Assert.Throws(Of HttpException)(Sub() UserConnection.ValidateCSRF()).GetHttpCode())
        Finally
            ' HttpContext.Current is shared static state, so it is cleared in Finally and later
            ' tests do not run inside this request.
            HttpContext.Current = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub DisabledAccountIsRefusedAtSignIn()
        ' isDisabled is stored as -1, the database's True. The password column value is bound to
        ' the single ? parameter.
        QueryFactory.GetQuery().Execute("INSERT INTO AV_Users (UserName, UserLogin, UserPassword, RightId, GroupId, isDisabled) VALUES ('Off', 'off', ?, 1, 1, -1)", "218F60A4646382DF68F2993D74C3FB8C")
        Dim connection As New UserConnection("Pages/MainMenu.aspx", AppContext.GetTranslation(eLanguageId.eng_uk), "")
        Assert.False(connection.Connect("off", "admin", False))
        ' A disabled account gets the same message as an unknown login or a wrong password.
        Assert.Equal("Unknown login or wrong password", connection.LastException.Message)
        ' The account is re-enabled through User.Save. The same credentials then pass
        ' CanConnectUser on the session service, so the earlier refusal came from the disabled
        ' flag alone.
        Dim user As New User(User.FindByLogin("off")) With {.IsDisabled = False}
        Assert.True(user.Save())
        Assert.True(SyvonixExchange.SessionComFactory.GetClientSession().CanConnectUser("off", "admin"))
    End Sub

    <Fact>
    Public Sub IdleSessionIsSignedOutAfterActivityTimeOut()
        ' AppSettings is one shared instance. The one-minute time-out set here is put back in
        ' Finally so that other tests keep normal session lifetimes.
        AppSettings.GetInstance()(AppSettings.eKey.ActivityTimeOut) = "1"
        Try
            Dim idle As AppContext.UserSession = AppContext.CreateSession(New User(1)), active As AppContext.UserSession = AppContext.CreateSession(New User(2))
            ' LastActivity is pushed two minutes back, past the one-minute limit. FindSession then
            ' returns Nothing for the idle session and still returns the fresh one.
            idle.LastActivity = Date.Now.AddMinutes(-2)
            Assert.Null(AppContext.FindSession(idle.Id))
            Assert.Same(active, AppContext.FindSession(active.Id))
            ' The active session is removed by hand so it does not show up in later tests' session
            ' lists.
            AppContext.RemoveSession(active.Id)
        Finally
            AppSettings.GetInstance()(AppSettings.eKey.ActivityTimeOut) = ""
        End Try
    End Sub

    <Fact>
    Public Sub SecondSignInFollowsTheGroupsChoiceThenTheSetting()
        ' The rule for a second sign-in depends on both the manager's group flag and the global
        ' DisallowConcurrentUsers setting. The test changes each one in turn.
        Dim manager As New User(User.FindByLogin("manager")), group As New Group(manager.GroupId)
        Dim first As AppContext.UserSession = AppContext.CreateSession(manager)
        Dim connection As New UserConnection("Pages/MainMenu.aspx", AppContext.GetTranslation(eLanguageId.eng_uk), "")
        HttpContext.Current = TestDatabase.NewRequest("http://127.0.0.1/Authentificate.aspx", "")
        Try
            AppSettings.GetInstance()(AppSettings.eAJAXKey.DisallowConcurrentUsers) = "1"
            ' The setting is on and the group keeps its seeded flag, so the second sign-in is
            ' refused and the first session stays.
            Assert.False(connection.Connect("manager", "manager", False))
            Assert.Equal(AppContext.GetTranslation(eLanguageId.eng_uk)("MsgUserAlreadyConnected"), connection.LastException.Message)
            Assert.Same(first, AppContext.FindSession(first.Id))
            ' With the group flag at 0, the sign-in succeeds even though DisallowConcurrentUsers
            ' is still 1.
            group.DisableConcurrentUsers = 0
            Assert.True(group.Save())
            Assert.True(connection.Connect("manager", "manager", False))
            AppSettings.GetInstance()(AppSettings.eAJAXKey.DisallowConcurrentUsers) = "0"
            ' With the group flag at 1, a plain sign-in is refused even though the setting is now
            ' 0.
            group.DisableConcurrentUsers = 1
            Assert.True(group.Save())
            Assert.False(connection.Connect("manager", "manager", False))
            ' Passing True as the third argument forces the sign-in. Every earlier session of the
            ' user is closed, including first and the one opened by the successful call above, so
            ' exactly one session remains.
            Assert.True(connection.Connect("manager", "manager", True))
            Assert.Null(AppContext.FindSession(first.Id))
            Assert.Single(AppContext.GetSessions().FindAll(Function(s) s.User.Id = manager.Id))
        Finally
            HttpContext.Current = Nothing
            ' The group row and the session list are shared across tests. Finally writes -1 back
            ' to the group and removes every manager session.
            group.DisableConcurrentUsers = -1
            group.Save()
            AppContext.GetSessions().FindAll(Function(s) s.User.Id = manager.Id).ForEach(Sub(s) AppContext.RemoveSession(s.Id))
        End Try
    End Sub

    <Fact>
    Public Sub RestartOfTheSessionManagerAsksThePasswordAndClosesEverySession()
        ' Binding port 0 lets the OS choose a free loopback port. It is saved as Port_Admin, and
        ' the listener is stopped so the admin remote service can use the port.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        AppSettings.GetInstance().SetValue("Port_Admin", CType(free.LocalEndpoint, IPEndPoint).Port.ToString())
        free.Stop()
        Dim admin As AppContext.UserSession = AppContext.CreateSession(New User(1))
        AppContext.CreateSession(New User(2))
        ' The request carries the admin session's id. IsValidPassword is expected to reject a
        ' wrong password and accept admin for that session.
        HttpContext.Current = TestDatabase.NewRequest("http://127.0.0.1/Pages/Account/UserPassword.aspx", admin.Id)
        Try
            Assert.False(BrisaTec.mdUsefull.IsValidPassword("wrong"))
            Assert.True(BrisaTec.mdUsefull.IsValidPassword("admin"))
            SyvonixExchange.SessionComFactory.GetClientSession()
        Finally
            HttpContext.Current = Nothing
        End Try
        SyvonixExchange.RemoteFactory.GetRemoteCall(SyvonixExchange.eRemoteService.Admin).Call("RestartSessionManager")
        ' The test polls the session list up to 50 times, 100 ms apart (about five seconds), and
        ' asserts it is empty once it empties or the time runs out.
        For n As Integer = 1 To 50
            If AppContext.GetSessions().Count = 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Empty(AppContext.GetSessions())
    End Sub

    <Fact>
    Public Sub SeededServerRowBearsTheNameOfThisMachine()
        Dim dir As String = Folder & "server/"
        ' Fresh database copies are written into dir. Their BrisaTec.mdb must hold exactly one
        ' AV_Servers row named after this machine.
        TestDatabase.LayOutDatabases(dir)
        Dim dr As IDataReader = QueryFactory.GetQuery(dir & "BrisaTec.mdb").GetReader("SELECT COUNT(*) FROM AV_Servers WHERE ServerName=?", MachineInfo.GetName())
        Assert.True(dr.Read())
        Assert.Equal(1, Converter.ToInt(dr(0)))
        dr.Close()
    End Sub

    <Fact>
    Public Sub DateIsWrittenInTheAskedFormat()
        ' The format follows .NET custom date patterns: 5 March 2026 at 14:07 with yyyyMMdd HH:mm
        ' gives 20260305 14:07, where HH is the 24-hour clock.
        Assert.Equal("20260305 14:07", BrisaTec.mdUsefull.TransformDateToString(New Date(2026, 3, 5, 14, 7, 0), "yyyyMMdd HH:mm"))
    End Sub

End Class
