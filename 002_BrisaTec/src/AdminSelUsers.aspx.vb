Option Strict On
Option Explicit On
Option Compare Binary

Imports SyvonixCommon
Imports SyvonixUsers
Imports SyvonixExchange
Imports SyvonixSurvey
Imports System.Web
Imports System.DBNull
Imports SyvonixDal

''' <summary>
''' Admin page for the user and company tree. It either switches the session to another user, or
''' writes the company XML and builds a context menu limited by the current user's rights.
''' </summary>
Public Class AdminSelUsers
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' REFRESH is the default; SETFOCUSON also passes the posted focusOnIds back through
    ''' m_strSetFocusOnIds.
    ''' </summary>
    Public Enum eAction
        REFRESH = 0
        SETFOCUSON = 1
    End Enum
    Protected m_nAction As eAction = eAction.REFRESH
    Protected m_strSetFocusOnIds As String = ""

    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected m_StrIsLicenceAvailable As String = "true"
    Protected m_strContextualMenu As String = ""
    Protected m_strFolderName As String = ""
    Protected m_strExportFileName As String = ""

    ''' <summary>
    ''' These values are cast directly from the Administration("Users") right level, so their
    ''' numbers must match those levels.
    ''' </summary>
    Public Enum eUsersLevel
        EditUsers = 0
        AddUsers = 1
        EditGroups = 2
        EditGroupsAddUsers = 3
        FullControl = 4
    End Enum

    Protected m_nAdminLevel As eUsersLevel = eUsersLevel.EditUsers

    'Message of error after connection as user
    Protected m_strErrorMessage As String = String.Empty

    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()


    Private m_MyUser As User = AppContext.GetUser
    Private m_MyRight As Right = Nothing

    'This constant is used to get the different settings in web config
    Private AppSettings As AppSettings = appsettings.GetInstance

    'Page load
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Loaded before anything else because both ConnectAsUser's caller path and
        ' GetContextualMenu depend on the rights.
        m_MyRight = AppContext.GetRight

        ' A non-empty Password means a connect-as request. When it succeeds the response has
        ' already ended; when it fails the normal page is built, possibly with m_strErrorMessage
        ' set.
        If Not Me.Request.Params("Password") = "" Then
            ' We are logging as user
            If Me.ConnectAsUser() Then Exit Sub
        End If

        ' The company XML files are written under usrLst and referenced by a relative URL.
        m_strFolderName = "../../.." & AppContext.GetPathAsUrl(mdUsefull.WriteXmlsOfCompanies("usrLst\"))

        Me.m_strContextualMenu = "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        Me.m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        Me.m_strContextualMenu &= "var MyContextMenu = new MenuBar;"

        'Get contextual menu
        Me.GetContextualMenu()

        ' The action is read after the menu is built; a non-numeric value cannot be converted to
        ' eAction.
        If Me.Request.Params("action") <> "" Then

            Me.m_nAction = CType(Me.Request.Params("action"), eAction)
            If m_nAction = eAction.SETFOCUSON Then Me.m_strSetFocusOnIds = Me.Request.Params("focusOnIds")

        End If


    End Sub

    'Connect as user
    Private Function ConnectAsUser() As Boolean

        ' focusOnIds must have exactly three parts separated by ";", with the group id second and
        ' the user id third. For example, "5;12;34" targets group 12 and user 34.
        Dim strUserIds() As String = Me.Request.Params("focusOnIds").Split(";".ToCharArray)
        If strUserIds.Length <> 3 Then Return False

        Dim oGroup As SyvonixUsers.Group = New SyvonixUsers.Group(CType(strUserIds(1), Integer))
        ' A LicenceExpiration of 0 means the group has no expiry. Otherwise it is compared with
        ' the current date, taken as an OLE Automation date and passed through GetAbsoluteNumber.
        If Not oGroup.LicenceExpiration = 0 Then
            If oGroup.LicenceExpiration <= mdUsefull.GetAbsoluteNumber(System.DateTime.Now.ToOADate) Then
                Dim chkLicence As New csError(csError.eCustomError.eAdmin_LICENCE_TIME_EXPIRED)
                m_strErrorMessage = chkLicence.MessageForJS

                Return False
            End If
        End If

        Dim sSessionId As String = AppContext.GetSessionId

        Dim sAccountantId As String = strUserIds(2)
        Dim sPassword As String = Me.Request.Params("Password")

        ' An empty result means the switch was refused, and the current session is left untouched.
        Dim sNewSessionId As String = SessionComFactory.GetClientSession.ConnectAsUser(sSessionId, sAccountantId, sPassword)
        If sNewSessionId = String.Empty Then Return False

        'Remove all Session objects and cookie
        Session.Clear()
        ' The old session state and cookies are cleared before the old session is removed, so
        ' nothing from the previous user is carried over.
        Request.Cookies.Clear()
        Response.Cookies.Clear()

        'Remove the current session 
        AppContext.RemoveSession(sSessionId)

        'User
        Dim oUser As New User(CType(sAccountantId, Integer))

        Dim lang As ILanguage = LanguageFactory.GetLanguage(oUser.LanguageId)
        ' If the user's language is missing, disabled or has id 0, it is reset to English and
        ' saved before the new session is created.
        If IsNothing(lang) OrElse (lang.IsDisabled Or lang.Id = 0) Then
            'The language of user not exist anymore
            oUser.LanguageId = eLanguageId.eng_uk
            oUser.Save()
            csLog.Trace(csLog.eType.Warnings, "The language of user not exist or not available", _
                "The system has automatically switch the language of user, because his actual language was deleted or not available", _
                "BrisaTec.AdminSelUsers.aspx()")
        End If

        AppContext.CreateSession(sNewSessionId, oUser)

        ' The cookie lasts one day and is marked Secure only when the request itself came over
        ' HTTPS.
        Dim cookie As New HttpCookie("SessionId", sNewSessionId)
        cookie.Expires = DateTime.Now.AddDays(1)
        cookie.Secure = Request.IsSecureConnection
        Response.Cookies.Add(cookie)

        'Reload the main window
        Response.Write("<script language=""javascript"">window.parent.p_wndMain.location.reload();</script>")
        ' Ending the response stops the rest of Page_Load, so only the reload script reaches the
        ' browser.
        Response.End()
        Return True


    End Function

    'Context Menu
    Private Sub GetContextualMenu()

        'The current license 
        Dim mylicense As ILicense = LicenseFactory.GetLicense
        'User counter
        Dim nCount As Integer = mdUsefull.GetUserCount()

        Dim myMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")
        myMenu.MenuBarName = "MyContextMenu"

        ' The menu is gated by this level. Add user and delete require level 1 or level 3 and
        ' above, so EditUsers (0) and EditGroups (2) get neither.
        Me.m_nAdminLevel = CType(m_MyRight.Administration("Users").Level, eUsersLevel)

        myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDisplay", m_MyTranslation("mnuDisplay")))
        myMenu("mnuDisplay").Action = "displayPropertiesWithMenu"

        If m_nAdminLevel = eUsersLevel.FullControl Then

            ' Create the menu root 
            ' ---------------------------------------------------------------------------------------
            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuAddCompany", m_MyTranslation("mnuAddCompany")))

            myMenu("mnuAddCompany").IconSrc = "../../../Styles/Images/Icon16x/Company.png"

            myMenu("mnuAddCompany").Action = "addCompany"


            ' Once the user count reaches MaxUsers, the company, group and user add entries are
            ' disabled. Only this check updates m_StrIsLicenceAvailable, so it stays "true" below
            ' full control.
            If mylicense.MaxUsers <= nCount Then
                myMenu("mnuAddCompany").isDisabled = True
                m_StrIsLicenceAvailable = "false"
            Else
                m_StrIsLicenceAvailable = "true"
            End If


            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuAddGroup", m_MyTranslation("mnuAddGroup")))
            myMenu("mnuAddGroup").Action = "addGroup"
            myMenu("mnuAddGroup").IconSrc = "../../../Styles/Images/Icon16x/Group.png"

            If mylicense.MaxUsers <= nCount Then
                myMenu("mnuAddGroup").isDisabled = True
            End If

        End If

        ' Create the menu level 1 
        ' ---------------------------------------------------------------------------------------
        If m_nAdminLevel >= eUsersLevel.EditGroupsAddUsers Or _
          m_nAdminLevel = eUsersLevel.AddUsers Then

            'Add a menu given the structure message 
            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuAddUser", m_MyTranslation("mnuAddUser")))
            myMenu("mnuAddUser").Action = "addUser"
            myMenu("mnuAddUser").IconSrc = "../../../Styles/Images/Icon16x/User.png"
            If mylicense.MaxUsers <= nCount Then
                myMenu("mnuAddUser").isDisabled = True
            End If

            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        End If

        ' These entries depend on separate visibility rights rather than on the Users level.
        If m_MyRight.Administration("SendEmail").Visible Then
            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSendEmail", m_MyTranslation("mnuSendEmail")))
            myMenu("mnuSendEmail").Action = "sendEmail"
            myMenu("mnuSendEmail").IconSrc = "../../../Styles/Images/Icon16x/Email.png"
        End If

        If m_MyRight.Administration("ConnectAsUser").Visible Then
            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuConnectionAsUser", m_MyTranslation("mnuConnectionAsUser")))
            myMenu("mnuConnectionAsUser").Action = "connectAsUser"
            myMenu("mnuConnectionAsUser").IconSrc = "../../../Styles/Images/Icon16x/ConnectionAs.png"
        End If

        If m_MyRight.Administration("IOUsersList").Visible Then
            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuExportList", m_MyTranslation("mnuUsersListExportation")))
            myMenu("mnuExportList").Action = "exportList"

            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuImportList", m_MyTranslation("mnuUsersListImportation")))
            myMenu("mnuImportList").Action = "importList"

            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        End If

        myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuReloadPage", m_MyTranslation("mnuReloadList")))
        myMenu("mnuReloadPage").Action = "reloadPage"
        myMenu("mnuReloadPage").IconSrc = "../../../Styles/Images/Icon16x/Refresh.png"


        '----> menus below are reserved for full control and sub-administrator user
        If m_nAdminLevel >= eUsersLevel.EditGroupsAddUsers Or _
           m_nAdminLevel = eUsersLevel.AddUsers Then

            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDelete", m_MyTranslation("mnuRemove")))
            myMenu("mnuDelete").IconSrc = "../../../Styles/Images/Icon16x/Delete.png"
            myMenu("mnuDelete").Action = "deleteItem"

        End If

        ' Appended to the setup text that Page_Load placed in the field.
        Me.m_strContextualMenu &= myMenu.GetJSMenu

    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
End Class
