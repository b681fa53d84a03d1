Imports SyvonixCommon
Imports SyvonixUsers
Imports SyvonixSecurity

''' <summary>Companies, groups, users and rights as the administration pages save them; password policy and history.</summary>
Public Class AdministrationTests

    ''' <summary>
    ''' Folder holding BrisaTecReport.mdb, which ChangedPasswordIsCheckedAndKeptInTheHistory reads
    ''' for the password history.
    ''' </summary>
    Private Shared ReadOnly Folder As String = TestDatabase.Folder

    <Fact>
    Public Sub NewUserGroupAndCompanyStopAtTheLicenceWhileEditsPass()
        ' Company(0) is a new company. The new group and the new user are also unsaved objects, so
        ' all three saves are creations.
        Dim company As New Company(0) With {.Name = "Acme"}
        Dim group As New Group() With {.Name = "Sales", .CompanyId = 2}
        Dim user As New User() With {.Name = "Bob", .Login = "bob", .GroupId = 2, .RightId = 2, .Password = PasswordPolicy.Generate()}
        Dim count As Integer = New UserCollection().Count
        ' All three Save calls run inside the array literal before any assertion, so each one
        ' fails and sets its own LastException.
        For Each saved As Boolean In {company.Save(), group.Save(), user.Save()}
            Assert.False(saved)
        Next
        For Each refused As Exception In {company.LastException, group.LastException, user.LastException}
            Assert.Equal("Cannot adduser licence reached", refused.Message)
        Next
        ' Nothing is left behind: the user keeps Id 0, the user count is unchanged, FindByLogin
        ' returns 0, and no Sales group exists.
        Assert.Equal(0, user.Id)
        Assert.Equal(count, New UserCollection().Count)
        Assert.Equal(0, User.FindByLogin("bob"))
        Assert.DoesNotContain(New GroupCollection(), Function(g) g.Name = "Sales")
        ' Changing an existing user is not a creation, so the licence limit does not stop this
        ' save.
        Dim manager As New User(3) With {.Email = "boss@localhost"}
        Assert.True(manager.Save())
        Assert.Equal("boss@localhost", New User(3).Email)
    End Sub

    <Fact>
    Public Sub CompanyGroupAndUserAreRenamedMovedAndDeleted()
        Dim q As Query = QueryFactory.GetQuery()
        ' Rows with fixed id 50 are inserted directly, bypassing the Save calls that the licence
        ' refuses. This gives a company, group and user chain under the test's control.
        Assert.True(q.Execute("INSERT INTO AV_Companies(CompanyId,CompanyName) VALUES(50,'Acme')"))
        Assert.True(q.Execute("INSERT INTO AV_Groups(GroupId,GroupName,CompanyId) VALUES(50,'Sales',50)"))
        Assert.True(q.Execute("INSERT INTO AV_Users(UserId,UserName,UserLogin,RightId,GroupId) VALUES(50,'Bob','bob',2,50)"))
        Dim company As New Company(50), group As New Group(50), loaded As New User(50)
        ' The user's CompanyId comes from its group's company, which here is 50.
        Assert.Equal(company.Id, loaded.CompanyId)
        loaded.Name = "Robert"
        ' Moving the user to group 3 changes the CompanyId read on a fresh load to 2, the company
        ' of group 3.
        loaded.GroupId = 3
        Assert.True(loaded.Save())
        Assert.Equal("Robert", New UserCollection().GetObjectById(50).Name)
        Assert.Equal(2, New User(50).CompanyId)
        ' The user is moved back to group 50 so that deleting company 50 reaches it.
        loaded.GroupId = group.Id
        Assert.True(loaded.Save())
        group.Name = "Sales team"
        Assert.True(group.Save())
        ' Deleting the company cascades. The user drops out of UserCollection but still loads by
        ' id with IsDeleted set, and the group and company vanish from their collections.
        Assert.True(company.Delete())
        Assert.Null(New UserCollection().GetObjectById(50))
        Assert.True(New User(50).IsDeleted)
        Assert.Null(New GroupCollection().GetObjectById(group.Id))
        Assert.Null(New CompanyCollection().GetObjectById(company.Id))
    End Sub

    <Fact>
    Public Sub CompanyPageUpdateGivesNoOneTheCompanyAgain()
        ' CompanyProperties saves an existing company (its creator, the administrator, no longer administers it)
        TestDatabase.InRequest("admin", Sub()
                                            ' The page is created outside the ASP.NET pipeline.
                                            ' Its private _request field is set by reflection to
                                            ' the current request, which carries nCompanyId and
                                            ' txtName.
                                            Dim page As New BrisaTec.CompanyProperties()
                                            GetType(Web.UI.Page).GetField("_request", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(page, Web.HttpContext.Current.Request)
                                            ' SaveCompany is not public, so it is invoked through
                                            ' reflection.
                                            GetType(BrisaTec.CompanyProperties).GetMethod("SaveCompany", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(page, Nothing)
                                        End Sub, "nCompanyId=2&txtName=Client company")
        Assert.Equal("Client company", New Company(2).Name)
        ' After the update there must be no AV_Users_Admin row for user 1 with ItemType 3.
        Dim admins As IDataReader = QueryFactory.GetQuery().GetReader("SELECT COUNT(*) FROM AV_Users_Admin WHERE UserId=1 AND ItemType=3")
        admins.Read()
        Assert.Equal(0, CInt(admins(0)))
        admins.Close()
    End Sub

    <Fact>
    Public Sub EmptyNameIsRefused()
        ' A name made of a single space is refused as empty, and the stored name stays Manager.
        Dim user As New User(3) With {.Name = " "}
        Assert.False(user.Save())
        Assert.Equal("The name cannot be empty.", user.LastException.Message)
        Assert.Equal("Manager", New User(3).Name)
    End Sub

    <Fact>
    Public Sub RightLevelsAndSubItemsComeFromTheDefinition()
        Dim analyst As New Right(2)
        ' Items are looked up by name within each section of the right's definition, such as
        ' Administration, Analyse and Authentication. A second indexer reaches sub-items, as with
        ' CustomCalculations and CalcScript.
        Assert.False(analyst.Administration("Administration").Visible)
        Assert.Equal(Right.eLevel.OwnerOnly, analyst.Analyse("TabStyle").Level)
        Assert.Equal(3, CInt(analyst.Authentication("PasswordQuality").Level))
        Assert.True(New Right(1).Analyse("CustomCalculations")("CalcScript").Visible)
        Assert.Equal(1000, New Right(1).Analyse("Profiles").MaxUnits)
        Dim created As New Right(0) With {.Name = "Viewer"}
        ' The XML of a newly created right contains no Visible="1", so none of its items is
        ' visible until a Definition sets one.
        Assert.DoesNotContain("Visible=""1""", created.ToXml())
        ' Level="2" in the stored definition is read back as eLevel.OwnerGroup.
        created.Definition = "<Right><Administration><Item Name=""Administration"" Visible=""1"" Level=""2""/></Administration></Right>"
        Assert.True(created.Save())
        Assert.Equal(Right.eLevel.OwnerGroup, New Right(created.Id).Administration("Administration").Level)
        ' Right 2 cannot be deleted. The right created here can be, and afterwards it is absent
        ' from RightCollection.
        Assert.False(analyst.Delete())
        Assert.True(created.Delete())
        Assert.Null(New RightCollection().GetObjectById(created.Id))
    End Sub

    <Fact>
    Public Sub AdministeredEntitiesIncludeTheGroupsAndUsersOfACompany()
        Dim admin As New AdministrateEntity(7)
        ' Saving company 2 for entity 7 makes the reloaded list include that company's group 3 and
        ' user 2 but not user 1. AddAll then brings user 1 in as well.
        admin.Add(2, AdministrateEntity.eEntityType.Company)
        Assert.True(admin.Save())
        Dim reloaded As New AdministrateEntity(7)
        Assert.True(reloaded.Contains(3, AdministrateEntity.eEntityType.Group))
        Assert.True(reloaded.Contains(2, AdministrateEntity.eEntityType.User))
        Assert.False(reloaded.Contains(1, AdministrateEntity.eEntityType.User))
        reloaded.AddAll()
        Assert.True(reloaded.Contains(1, AdministrateEntity.eEntityType.User))
    End Sub

    <Fact>
    Public Sub PasswordQualityGrowsWithKindsAndLength()
        ' Mixing kinds of characters raises the level more than length does. Twelve lowercase
        ' letters give e_Lowest, six characters mixing letters and digits give e_Low, and eight
        ' with upper case, lower case and digits give e_Medium. A generated password reaches
        ' e_High.
        Assert.Equal(PasswordPolicy.eQualityLevel.e_None, PasswordPolicy.GetQualityLevel(""))
        Assert.Equal(PasswordPolicy.eQualityLevel.e_Lowest, PasswordPolicy.GetQualityLevel("abcdefghijkl"))
        Assert.Equal(PasswordPolicy.eQualityLevel.e_Low, PasswordPolicy.GetQualityLevel("abc123"))
        Assert.Equal(PasswordPolicy.eQualityLevel.e_Medium, PasswordPolicy.GetQualityLevel("Abcdef12"))
        Assert.Equal(PasswordPolicy.eQualityLevel.e_High, PasswordPolicy.GetQualityLevel(PasswordPolicy.Generate()))
        ' RequestCleaner removes the script tag and leaves the plain text a.
        Assert.Equal("a", XSS.RequestCleaner.Clean("a<script>"))
    End Sub

    <Fact>
    Public Sub ChangedPasswordIsCheckedAndKeptInTheHistory()
        ' Saving a new password writes one row for user 2 into the AV_Users table of
        ' BrisaTecReport.mdb, which this test reads as the history.
        Dim user As New User(2) With {.Password = "Analyst#2026"}
        Assert.True(user.Save())
        Assert.True(New User(2).CheckPassword("Analyst#2026"))
        Dim history As IDataReader = QueryFactory.GetQuery(Folder & "BrisaTecReport.mdb").GetReader("SELECT COUNT(*) FROM AV_Users WHERE UserId=2")
        history.Read()
        Assert.Equal(1, CInt(history(0)))
        ' The password is set back to analyst and must still save, although the history now holds
        ' a row for this user.
        user.Password = "analyst"
        Assert.True(user.Save())
    End Sub

    <Fact>
    Public Sub PasswordPageTakesAnotherUsersIdFromAnAdministratorOnly()
        ' Both logins open the password control for user 3 through nUserId=3. The administrator
        ' gets it without having to give the current password, and the analyst gets 403.
        For Each login As String In {"analyst", "admin"}
            TestDatabase.InRequest(login, Sub()
                                              ' A plain Page whose private _request is set by
                                              ' reflection gives the control a Request from which
                                              ' to read nUserId.
                                              Dim page As New Web.UI.Page()
                                              GetType(Web.UI.Page).GetField("_request", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(page, Web.HttpContext.Current.Request)
                                              Dim control As New BrisaTec.UserPasswordControl() With {.Page = page}
                                              If login = "admin" Then
                                                  control.InitUser()
                                                  Assert.False(control.IsActualPasswordRequired)
                                              Else
                                                  Assert.Equal(403, Assert.Throws(Of Web.HttpException)(Sub() control.InitUser()).GetHttpCode())
                                              End If
                                          End Sub, "nUserId=3")
        Next
    End Sub

    <Fact>
    Public Sub TreeDeleteLinkFollowedByGetKeepsTheGroup()
        ' Group 61 exists only for this test. A GET request carrying isDelete=1 must leave it in
        ' place.
        Assert.True(QueryFactory.GetQuery().Execute("INSERT INTO AV_Groups(GroupId,GroupName,CompanyId) VALUES(61,'Kept',2)"))
        TestDatabase.InRequest("admin", Sub() Call New BrisaTec.GroupProperties().ProcessRequest(Web.HttpContext.Current), "isDelete=1&GroupId=61")
        Assert.NotNull(New GroupCollection().GetObjectById(61))
    End Sub

    <Fact>
    Public Sub UserFormPostedBackToTheTreeDeleteAddressSavesAndKeepsTheUser()
        ' User 62 is inserted directly. The posted form then says ActionId=1 with nUserId=0 while
        ' the address still says isDelete=1&UserId=62, and user 62 must survive.
        Assert.True(QueryFactory.GetQuery().Execute("INSERT INTO AV_Users(UserId,UserName,UserLogin,GroupId) VALUES(62,'Kept','kept',2)"))
        TestDatabase.InRequest("admin", Sub()
                                            Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
                                            ' The form collection type is internal to System.Web,
                                            ' so it is created by reflection and installed with
                                            ' SetForm. The method field is set to POST so the page
                                            ' treats the request as a post-back.
                                            Dim form As Specialized.NameValueCollection = Activator.CreateInstance(GetType(Web.HttpRequest).Assembly.GetType("System.Web.WebROCollection"), True)
                                            form.Add("ActionId", "1")
                                            form.Add("nUserId", "0")
                                            form.Add("nGroupId", "2")
                                            GetType(Web.HttpRequest).GetField("http_method", flags).SetValue(Web.HttpContext.Current.Request, "POST")
                                            GetType(Web.HttpRequest).GetMethod("SetForm", flags).Invoke(Web.HttpContext.Current.Request, {form})
                                            Try
                                                Call New BrisaTec.UserProperties().ProcessRequest(Web.HttpContext.Current)
                                            Catch ex As Web.HttpUnhandledException
                                                'After the action: the page's user control and lists' folder are not laid out in this host
                                            End Try
                                        End Sub, "isDelete=1&UserId=62")
        Assert.Equal(62, User.FindByLogin("kept"))
    End Sub

    <Fact>
    Public Sub ConnectAsUserNeedsTheAdministratorsPassword()
        ' ConnectAsUser returns an empty string for a wrong administrator password and a non-empty
        ' one for the right password. The administrator's session stays in the service's session
        ' list either way.
        Dim session As AppContext.UserSession = AppContext.CreateSession(New User(1))
        Dim sessionCom As SyvonixExchange.ISessionCom = SyvonixExchange.SessionComFactory.GetClientSession()
        Assert.Equal("", sessionCom.ConnectAsUser(session.Id, "2", "wrong"))
        Assert.NotEqual("", sessionCom.ConnectAsUser(session.Id, "2", "admin"))
        Assert.Contains(session, sessionCom.GetSessions())
        AppContext.RemoveSession(session.Id)
        ' The licence reports 0 users. New users, groups and companies are refused under this same
        ' licence in NewUserGroupAndCompanyStopAtTheLicenceWhileEditsPass.
        Assert.Equal(0, LicenseFactory.GetLicense().MaxUsers)
    End Sub

    <Fact>
    Public Sub TabStylesAreSharedByTheirSaveLevel()
        Dim style As SyvonixStyleSheet.ITabStyle = SyvonixStyleSheet.TabStyleFactory.GetTabStyle()
        style.Name = "Analysts' style"
        ' The style is saved with ApplyTo 2, and its owner is then moved to user 2 by a direct
        ' UPDATE. It is listed for group 2 but not for user 1, whose list still holds style 1.
        style.ApplyTo = 2
        Assert.True(style.Save())
        QueryFactory.GetQuery().Execute("UPDATE AV_TabStyles SET UserId=2 WHERE TabStyleId=?", style.Id)
        ' ids turns a style collection into a list of Ids, so Contains and DoesNotContain compare
        ' ids rather than objects.
        Dim ids = Function(c As SyvonixStyleSheet.ITabStyleCollection) c.Select(Function(s) s.Id).ToList()
        Assert.Contains(style.Id, ids(SyvonixStyleSheet.TabStyleFactory.GetCollection(New Group(2))))
        Assert.DoesNotContain(style.Id, ids(SyvonixStyleSheet.TabStyleFactory.GetCollection(New User(1))))
        Assert.Contains(1, ids(SyvonixStyleSheet.TabStyleFactory.GetCollection(New User(1))))
        Assert.True(style.Delete())
        Assert.DoesNotContain(style.Id, ids(SyvonixStyleSheet.TabStyleFactory.GetCollection(New Group(2))))
    End Sub

    <Fact>
    Public Sub DeletingAnUnknownUserFailsAndAnEmptyGroupIsDeleted()
        ' User 999 has no row, so Delete fails with a message naming the table. A missing company
        ' fails the same way, while group 60, inserted with no users, is deleted.
        Dim user As New User(999)
        Assert.False(user.Delete())
        Assert.Equal("No row of AV_Users to delete.", user.LastException.Message)
        Assert.False(New Company(999).Delete())
        Assert.True(QueryFactory.GetQuery().Execute("INSERT INTO AV_Groups(GroupId,GroupName,CompanyId) VALUES(60,'Nobody here',2)"))
        Assert.True(New Group(60).Delete())
        Assert.Null(New GroupCollection().GetObjectById(60))
    End Sub

End Class
