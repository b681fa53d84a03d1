Imports System.Web
Imports SyvonixCommon
Imports SyvonixUsers

''' <summary>Sign-in through UserConnection and the session service, as Authentificate.aspx runs it (the cookies and the redirect are tried against the running site).</summary>
Public Class SignInTests

    Private Shared ReadOnly Folder As String = TestDatabase.Folder

    Private Shared Function NewConnection() As UserConnection
        ' A connection that targets the main menu page and uses the English (UK) translation.
        Return New UserConnection("Pages/MainMenu.aspx", AppContext.GetTranslation(eLanguageId.eng_uk), "")
    End Function

    <Fact>
    Public Sub AdministratorIsAcceptedAndHisSessionHoldsHisRight()
        ' CanConnectUser checks the login and password through the session service, without a web
        ' request.
        Assert.True(SyvonixExchange.SessionComFactory.GetClientSession().CanConnectUser("admin", "admin"))
        ' CreateSession registers the session. It can then be found by its Id, or by its
        ' ConnectionKey as in the next check.
        Dim session As AppContext.UserSession = AppContext.CreateSession(New User(User.FindByLogin("admin")))
        Assert.Equal("admin", AppContext.FindSession(session.Id).User.Login)
        Assert.True(AppContext.FindSession(session.ConnectionKey, True).Right.Administration("Administration").Visible)
        AppContext.RemoveSession(session.Id)
        ' After RemoveSession, a lookup by the same Id returns Nothing.
        Assert.Null(AppContext.FindSession(session.Id))
    End Sub

    <Fact>
    Public Sub WrongPasswordOrUnknownLoginIsRefused()
        Dim connection As UserConnection = NewConnection()
        ' A wrong password and an unknown login both fail. The wrong password gives a message that
        ' does not say which of the two was wrong.
        Assert.False(connection.Connect("admin", "wrong", False))
        Assert.Equal("Unknown login or wrong password", connection.LastException.Message)
        Assert.False(connection.Connect("nobody", "admin", False))
        ' Connect ran with no HttpContext, so the cookies and redirect of the page are not
        ' exercised here.
        Assert.Null(HttpContext.Current)
    End Sub

    <Fact>
    Public Sub WithoutSessionNobodyIsSignedIn()
        ' Outside a request there is no session, so user and right are Nothing and the session id
        ' comes back empty.
        Assert.Null(AppContext.GetUser())
        Assert.Null(AppContext.GetRight())
        Assert.Equal("", AppContext.GetSessionId())
    End Sub

    <Fact>
    Public Sub AccountLocksAfterTooManyWrongPasswords()
        ' A new account with a stored password hash and a zero failure count.
        QueryFactory.GetQuery().Execute("INSERT INTO AV_Users (UserName, UserLogin, UserPassword, RightId, GroupId) VALUES ('Lock', 'lock', ?, 1, 1)", "218F60A4646382DF68F2993D74C3FB8C")
        Dim session As SyvonixExchange.ISessionCom = SyvonixExchange.SessionComFactory.GetClientSession()
        ' Each of the first three wrong passwords is reported as a bad password.
        For i As Integer = 1 To 3
            Assert.False(session.CanConnectUser("lock", "wrong"))
            Assert.Equal(Syvonix.Common.Errors.eErrorCode.Role_BadPassword, session.ExceptionNumber)
        Next
        ' The fourth attempt is refused with the locked code rather than the bad-password code.
        Assert.False(session.CanConnectUser("lock", "admin"))
        Assert.Equal(Syvonix.Common.Errors.eErrorCode.Role_UserLocked, session.ExceptionNumber)
    End Sub

    <Fact>
    Public Sub MainScreenMenuEndingWithASubMenuIsBuiltWithTheToolbarSeparatorAfterIt()
        Dim q As Query = QueryFactory.GetQuery()
        ' Row 43 is a tool-bar item under parent 40 that holds a sub menu and asks for a separator
        ' after it. Row 44 is its only child and the last row read. The value -1 stands for True
        ' in these flag columns.
        Assert.True(q.Execute("INSERT INTO AV_Menus(MenuOrder,ParentId,Name,TranslationKey,Action,MenuType,isInToolBar,isContainSubMenu,AddSeparatorAfter) VALUES(43,40,'mnuTools','mnuAbout','',1,-1,-1,-1),(44,43,'mnuSub','mnuOpen','showOpen',1,-1,0,0)"))
        Dim toolBar As String = ""
        Try
            ' Reading past the last row must end the sub item loop
            Assert.True(Threading.Tasks.Task.Run(Sub() TestDatabase.InRequest("admin", Sub() toolBar = New BrisaTec.csMenu(0).GetMenu("mnuHelp").GetJSToolBar())).Wait(10000))
        Finally
            ' The inserted menu rows are removed even when the build fails or times out.
            q.Execute("DELETE FROM AV_Menus WHERE MenuOrder > 42")
        End Try
        Assert.Contains("tb_mnuSub", toolBar)
        Assert.Contains("ToolBarSeparator", toolBar)
    End Sub

    <Fact>
    Public Sub MainScreenOpensTheDefaultSurveyOrTheLastOneOpened()
        Dim q As Query = QueryFactory.GetQuery()
        ' Survey 52 is live and survey 53 is marked deleted.
        Assert.True(q.Execute("INSERT INTO AV_Surveys(SurveyId,Name,ServerId,DataSource,DataSourceType,isDeleted) VALUES(52,'Wave 2',1,'Sample.qes',0,0),(53,'Gone',1,'Sample.qes',0,1)"))
        Assert.True(q.Execute("INSERT INTO AV_Users(UserId,UserName,UserLogin,RightId,GroupId) VALUES(70,'Reader','reader',2,2)"))
        TestDatabase.InRequest("reader", Sub()
                                             Dim user As User = AppContext.GetUser()
                                             ' With no default survey and no opening history, the
                                             ' result is 0.
                                             Assert.Equal(0, BrisaTec.mdUsefull.GetSurveyToOpen(user))
                                             user.DefaultSurveyId = 52
                                             Assert.Equal(52, BrisaTec.mdUsefull.GetSurveyToOpen(user))
                                             user.DefaultSurveyId = 53
                                             ' A deleted default survey, or one that does not
                                             ' exist, gives 0.
                                             Assert.Equal(0, BrisaTec.mdUsefull.GetSurveyToOpen(user))
                                             user.DefaultSurveyId = 999
                                             Assert.Equal(0, BrisaTec.mdUsefull.GetSurveyToOpen(user))
                                             user.DefaultSurveyId = 0
                                             ' The reader opens 52 and then 1, then makes tables
                                             ' on 52. Another user then opens 52. The result is 1,
                                             ' the last survey this user opened: other event types
                                             ' and other users' events are ignored.
                                             BrisaTec.mdUsefull.TraceInReport(BrisaTec.csReportEvent.eEventType.OpenSurvey, 52)
                                             BrisaTec.mdUsefull.TraceInReport(BrisaTec.csReportEvent.eEventType.OpenSurvey, 1)
                                             BrisaTec.mdUsefull.TraceInReport(BrisaTec.csReportEvent.eEventType.DoTables, 52)
                                             Assert.True(New BrisaTec.csReportEvent With {.Type = BrisaTec.csReportEvent.eEventType.OpenSurvey, .UserId = 1, .SurveyId = 52}.Save())
                                             Assert.Equal(1, BrisaTec.mdUsefull.GetSurveyToOpen(user))
                                             user.DefaultSurveyId = -1
                                             ' A default of -1 gives 0 even though there is
                                             ' opening history.
                                             Assert.Equal(0, BrisaTec.mdUsefull.GetSurveyToOpen(user))
                                             user.DefaultSurveyId = 0
                                             BrisaTec.mdUsefull.TraceInReport(BrisaTec.csReportEvent.eEventType.OpenSurvey, 53)
                                             ' The last survey opened was the deleted one, 53, so
                                             ' nothing is opened.
                                             Assert.Equal(0, BrisaTec.mdUsefull.GetSurveyToOpen(user))
                                         End Sub)
    End Sub

    <Fact>
    Public Sub TranslationFallsBackToEnglish()
        ' A key with no French text falls back to the English text, and a key found in no language
        ' gives "".
        Assert.Equal("Unknown login or wrong password", AppContext.GetTranslation(eLanguageId.fra_fr)("MsgBadLoginOrPassword"))
        Assert.Equal("", AppContext.GetTranslation(eLanguageId.eng_uk)("NoSuchKey"))
    End Sub

End Class
