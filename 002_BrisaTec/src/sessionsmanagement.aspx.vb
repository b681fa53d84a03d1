' Manages session timeouts and lock settings, and acts on online sessions through the remote Admin
' service. Page_Load reads an action only from a POST, runs it, then always reads the settings
' back into protected fields, so the page shows the values after any save. Disconnecting a user
' and restarting the session manager both need a valid posted password, and a bad one only sets
' m_strErrorMessage. SaveSettings writes the posted values, persists them, then asks the remote
' service to reload.
Imports SyvonixCommon
Public Class SessionsManagement
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "
    ''' <summary>
    ''' The values 1, 2 and 3 arrive as the numeric "action" parameter.
    ''' </summary>
    Public Enum eAction
        None = 0
        DisconnectUser
        SaveSettings
        RestartManager
    End Enum
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected m_MyTranslation As SyvonixCommon.Translation = AppContext.GetTranslation
    Protected AppHelper As SyvonixCommon.WebAppHelper = WebAppHelper.GetInstance()
    Protected m_strContextualMenu As String = String.Empty
    Protected m_nAction As eAction = eAction.None
    ''' <summary>
    ''' Set only when the password check fails, and empty otherwise.
    ''' </summary>
    Protected m_strErrorMessage As String = String.Empty
    Protected m_nConnectionTimeOut As Integer = 0
    Protected m_nActivityTimeOut As Integer = 0
    Protected m_nMaxTimeOut As Integer = 0
    Protected m_nNumberOfAttempts As Integer = 0
    Protected m_nLockDuration As Integer = 0
    ''' <summary>
    ''' Declared Integer, and it holds -1 until Page_Load reads the stored setting.
    ''' </summary>
    Protected m_strSessionTimeoutV6 As Integer = -1
    ''' <summary>
    ''' Holds attribute text ready for a checkbox, either checked="checked" or empty.
    ''' </summary>
    Protected m_strDisallowConcurrentUsersV6 As String = ""
    Protected FlatTabSettings As FlatTab
    Protected FlatTabSessions As FlatTab
    Private MySettings As SyvonixCommon.AppSettings = AppSettings.GetInstance()
#End Region

    ''' <summary>
    ''' The parameter key under which the session index is sent to the remote RemoveSession call.
    ''' </summary>
    Private Const PARAM_SESSION_INDEX = "sessIdx"

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        FlatTabSettings.tabTitle = m_MyTranslation("tabSessionsSettings")
        FlatTabSessions.tabTitle = m_MyTranslation("tabOnLineSessions")
        ' A GET never triggers an action, and CInt throws on a non-numeric action value.
        If (Request.HttpMethod = "POST" And Request.Params("action") <> String.Empty) Then
            m_nAction = CInt(Request.Params("action"))
        End If
        Select Case m_nAction
            Case eAction.DisconnectUser
                DisconnectUser()
            Case eAction.SaveSettings
                SaveSettings()
            Case eAction.RestartManager
                RestartSession()
        End Select

        ' These reads follow the action so that a save in this request is reflected, and CInt
        ' throws if a stored value is not numeric.
        m_nConnectionTimeOut = CInt(MySettings(AppSettings.eKey.ConnexionTimeOut))
        m_nActivityTimeOut = CInt(MySettings(AppSettings.eKey.ActivityTimeOut))
        m_nMaxTimeOut = CInt(MySettings(AppSettings.eKey.MaxSessionTimeOut))
        m_nNumberOfAttempts = CInt(MySettings(AppSettings.eKey.NumberOfAttempts))
        m_nLockDuration = CInt(MySettings(AppSettings.eKey.LockDuration))

        m_strSessionTimeoutV6 = CInt(MySettings(AppSettings.eAJAXKey.SessionTimeOut))
        ' IIf gives the checked attribute text when the stored flag converts to True.
        m_strDisallowConcurrentUsersV6 = IIf(Converter.ToBoolean(MySettings(AppSettings.eAJAXKey.DisallowConcurrentUsers)), "checked=""checked""", "")

        m_strContextualMenu = "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu += "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu += "var MyContextMenu = new MenuBar;"
        GetContextualMenu()
    End Sub

    Private Sub RestartSession()
        ' The restart request is sent only after the password is accepted, and the event is logged
        ' first.
        If Not IsValidPassword(Request.Params("password")) Then
            m_strErrorMessage = m_MyTranslation("MsgBadPassword")
        Else
            SyvonixLogs.LogEvent.AddEvent(SyvonixLogs.LogEvent.eType.Information, "Restart the session manager", "Restart the session manager", "SessionManagement.RestartSession()")

            SyvonixExchange.RemoteFactory.GetRemoteCall(SyvonixExchange.eRemoteService.Admin).Call( _
                "RestartSessionManager")
        End If

    End Sub

    'Add a password checking
    Private Sub DisconnectUser()
        Dim strUserName As String
        If Not IsValidPassword(Request.Params("password")) Then
            m_strErrorMessage = m_MyTranslation("MsgBadPassword")
        Else
            strUserName = Request.Params("sessionUsrName")
            ' The user name serves only in the log text, and the session is removed by the posted
            ' sessionindex.
            SyvonixLogs.LogEvent.AddEvent(SyvonixLogs.LogEvent.eType.Information, "Disconnect user", "Disconnect the user '" & strUserName & "'", "SessionManagement.DisconnectUser()")

            ' The index is converted implicitly from the request string to Integer.
            Dim nIndex As Integer = Request.Params("sessionindex")
            Dim hshParam As New SyvonixCommon.HashList
            hshParam.Add(PARAM_SESSION_INDEX, nIndex)
            SyvonixExchange.RemoteFactory.GetRemoteCall(SyvonixExchange.eRemoteService.Admin).Call( _
                "RemoveSession", hshParam)
        End If
    End Sub

    Private Sub SaveSettings()
        ' Each posted field goes through CInt, so an empty or non-numeric field throws before
        ' anything is saved.
        MySettings(AppSettings.eKey.ConnexionTimeOut) = CInt(Request.Params("txtConnectionTimeOut"))
        MySettings(AppSettings.eKey.ActivityTimeOut) = CInt(Request.Params("txtActivityTimeOut"))
        MySettings(AppSettings.eKey.MaxSessionTimeOut) = CInt(Request.Params("txtMaxSessionDuration"))
        MySettings(AppSettings.eKey.NumberOfAttempts) = CInt(Request.Params("txtAttemptsBeforeLock"))
        MySettings(AppSettings.eKey.LockDuration) = CInt(Request.Params("txtLockDuration"))

        MySettings(AppSettings.eAJAXKey.SessionTimeOut) = CInt(Request.Params("txtSessionTimeoutV6"))
        ' The checkbox counts as set when any non-empty value is posted for
        ' chkDisableConcurrentUsers.
        MySettings(AppSettings.eAJAXKey.DisallowConcurrentUsers) = Converter.ToInt(Not String.IsNullOrEmpty(Request.Params("chkDisableConcurrentUsers")))

        ' Save runs before the remote ReloadSettings call, so the service reloads the persisted
        ' values.
        MySettings.Save()
        SyvonixExchange.RemoteFactory.GetRemoteCall(SyvonixExchange.eRemoteService.Admin).Call( _
            "ReloadSettings")
    End Sub

    ''' <summary>
    ''' Appends a menu with one Disconnect item, bound to the disconnectSession action, to the
    ''' script prefix built in Page_Load.
    ''' </summary>
    Private Sub GetContextualMenu()
        Dim ObjjsMenuBar As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuSession", "mnuSession")
        ObjjsMenuBar.MenuBarName = "MyContextMenu"
        ObjjsMenuBar.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDisconnect", m_MyTranslation("mnuDisconnect")))
        ObjjsMenuBar("mnuDisconnect").IconSrc = "../../../../Styles/Images/Icon16x/exit.png"
        ObjjsMenuBar("mnuDisconnect").Action = "disconnectSession"
        m_strContextualMenu += ObjjsMenuBar.GetJSMenu(False)
    End Sub

End Class
