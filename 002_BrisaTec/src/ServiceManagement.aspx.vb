Partial Public Class ServiceManagement
    Inherits System.Web.UI.Page

    'DO NOT CHANGE THIS WITHOUT CHANGING IT IN AVSERVER
    Public Const BRISATECSERVER_STATE_FILENAME As String = "ServerResources\AVSState.xml"
    Public Const AVTASKSMANAGER_STATE_FILENAME As String = "ServerResources\AVTMgrState.xml"
    Public Const MANIFEST_VERSION_FILENAME As String = "ServerResources\ManifestVersion.xml"

    ''' <summary>
    ''' Keys of the HashList returned by the remote GetServerState call. Each async request returns
    ''' the entry for one of them.
    ''' </summary>
    Private Const AVS_STATE_KEY As String = "BrisaTecServer"
    Private Const AVT_STATE_KEY As String = "AVTasksManager"

    ''' <summary>
    ''' Must stay declared before the fields below. Instance field initializers run in declaration
    ''' order, and m_strVersion and the three file URLs read from this instance.
    ''' </summary>
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_strContextualMenu As String = String.Empty
    ''' <summary>
    ''' These hold " checked " or stay empty, for insertion into the form's input tags. LoadOptions
    ''' sets them, and m_strButtonDownloadManifest gets " disabled " the same way.
    ''' </summary>
    Protected m_isAutoRestartAVSChecked As String = String.Empty
    Protected m_isAutoRestartAVTasksChecked As String = String.Empty
    Protected m_isAllowLiveUpdate As String = String.Empty
    Protected m_isAllowSupportAccount As String = String.Empty
    Protected m_strButtonDownloadManifest As String = String.Empty
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()
    Protected m_strVersion As String = AppSettings(SyvonixCommon.AppSettings.eKey.AppRelease)
    Protected m_strManifestFile As String = "../../../../" & SyvonixCommon.AppContext.GetPathAsUrl(AppSettings(SyvonixCommon.AppSettings.eKey.UploadDirectory) & MANIFEST_VERSION_FILENAME)
    Protected m_strAVSStateFile As String = "../../../../" & SyvonixCommon.AppContext.GetPathAsUrl(AppSettings(SyvonixCommon.AppSettings.eKey.UploadDirectory) & BRISATECSERVER_STATE_FILENAME)
    Protected m_strAVTStateFile As String = "../../../../" & SyvonixCommon.AppContext.GetPathAsUrl(AppSettings(SyvonixCommon.AppSettings.eKey.UploadDirectory) & AVTASKSMANAGER_STATE_FILENAME)

    'For chart engine
    Protected m_strCmbChartEngine As String = String.Empty

    ''' <summary>
    ''' Not assigned in this class. InitTabs sets their visibility and titles on every full page
    ''' load.
    ''' </summary>
    Protected FlatTabAVSMgt As FlatTab
    Protected FlatTabMisc As FlatTab
    Protected FlatTabAVTasksMgr As FlatTab
    Protected FlatTabChartEngine As FlatTab

    Private m_nActionId As eAction = eAction.None
    Protected m_strErrorMessage As String = String.Empty
    Protected m_strServerName As String = String.Empty
    Private m_MyServer As SyvonixExchange.IServer = Nothing
    ''' <summary>
    ''' Raw srv value, where an "a" marks a root selection. When no server is found, it is replaced
    ''' by the current server's id.
    ''' </summary>
    Protected m_strServerId As String = String.Empty

    ''' <summary>
    ''' Recomputed by InitServer on a normal load; a root selection always shows both components.
    ''' </summary>
    Protected m_IsAVS As Boolean = True
    Protected m_IsAVT As Boolean = True
    Protected m_isRoot As Boolean = False
    Protected m_isCurrentServer As Boolean = False

    ''' <summary>
    ''' Set when the request carries an st parameter. Such requests return only one state value and
    ''' skip the rest of the page.
    ''' </summary>
    Private m_isAsynchQuery As Boolean = False

    ''' <summary>
    ''' The posted nAction is the member's numeric value, e.g. 3 is RestartAVS, 9 UnloadApplication
    ''' and 10 DownloadManifest. Inserting or reordering members changes what a posted number means.
    ''' </summary>
    Private Enum eAction
        None
        StartAVS
        StopAVS
        RestartAVS
        StartAVTMgr
        StopAVTMgr
        RestartAVTMgr
        SetSettings
        CleanResources
        UnloadApplication
        DownloadManifest
    End Enum


    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' A missing st is Nothing, which compares equal to String.Empty, so only a non-empty st
        ' makes the request asynchronous.
        If Request.Params("st") <> String.Empty Then
            m_isAsynchQuery = True
        End If

        'This the server that the configuration page is looking at
        InitServer()

        If m_isAsynchQuery Then
            ' GetStateAsynchFromServer ends the response itself. The Return keeps the page setup
            ' below from running if control ever comes back.
            GetStateAsynchFromServer()
            Return
        End If

        'reset state
        Session.Remove("ServerState")

        ' Runs before the tabs and options are built, so settings saved by a SetSettings post are
        ' what LoadOptions then reads.
        Execute()

        InitTabs()

        LoadOptions()

        If m_isCurrentServer Then
            ' Chart options apply only to the machine running the page, matching the chart tab
            ' visibility set in InitTabs.
            LoadChartOptions()
        End If


        ' Client script text that sets up the contextual menu.
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"

    End Sub

    Private Sub InitServer()

        ' Async queries reuse the server stored by the last full load. If the session has none,
        ' they resolve srv like a normal request.
        If m_isAsynchQuery And Not IsNothing(Session("srv")) Then
            m_MyServer = Session("srv")
        Else
            m_strServerId = Request.Params("srv")
            If m_strServerId <> String.Empty Then

                ' An "a" anywhere in the id flags a root selection, e.g. "a12" becomes root server
                ' 12, while "12" is server 12 alone.
                If Not m_strServerId.IndexOf("a") = -1 Then
                    m_isRoot = True
                End If
                Dim nServerId As Integer = m_strServerId.Replace("a", "")
                ' Zero or negative ids skip the lookup and fall back to the current server below.
                If nServerId > 0 Then
                    m_MyServer = SyvonixExchange.ServerFactory.GetServer(nServerId)
                End If

            End If
            If IsNothing(m_MyServer) Then
                m_MyServer = SyvonixExchange.ServerFactory.GetCurrentServer
                ' The Integer id is converted into the string field, so it carries no "a" marker.
                m_strServerId = m_MyServer.Id
            End If

            m_strServerName = m_MyServer.Name

            If m_isRoot Then
                m_strServerName = String.Format(m_MyTranslation("lblAllMirroringServerOf"), m_strServerName)
            End If

            ' Compared after the root wrapping, so the current-server label and flag follow the
            ' displayed name, not the raw one.
            If m_strServerName = SyvonixCommon.MachineInfo.GetName() Then
                m_strServerName = String.Format(m_MyTranslation("lblCurrentServer"), m_strServerName)
                m_isCurrentServer = True
            End If

            ' A root selection always shows both components. Otherwise a component is shown unless
            ' its loading mode is Disabled.
            m_IsAVS = m_isRoot Or m_MyServer.BrisaTecServer.LoadingMode <> SyvonixExchange.eComponentLoadingMode.Disabled
            m_IsAVT = m_isRoot Or m_MyServer.AVTasksManager.LoadingMode <> SyvonixExchange.eComponentLoadingMode.Disabled

            Session.Remove("srv")
            ' Stored for the async state queries that follow, which read it back in InitServer.
            Session.Add("srv", m_MyServer)

        End If


    End Sub

    Private Sub GetStateAsynchFromServer()

        ' Discards anything already buffered so the body holds only the state value.
        Response.Clear()

        Dim oRemoteCall As SyvonixExchange.IRemoteCall = SyvonixExchange.RemoteFactory.GetRemoteCall(SyvonixExchange.eRemoteService.AVS)
        Dim strResult As String = String.Empty
        ' Blocks until the target server answers with XML that HashList.FromXml then parses.
        strResult = oRemoteCall.CallAndWaitResponse(m_MyServer, "GetServerState")

        Dim oHashList As SyvonixCommon.HashList = New SyvonixCommon.HashList()

        ' If parsing fails, st names neither field, or the key is absent, the response body is
        ' empty.
        If oHashList.FromXml(strResult) Then
            ' st names the client field being refreshed: txtAVSState receives the BrisaTecServer
            ' entry and txtAVTasksState the AVTasksManager entry.
            If ((Request.Params("st") = "txtAVSState") And (oHashList.ContainsKey(AVS_STATE_KEY))) Then
                Response.Write(oHashList(AVS_STATE_KEY))
            End If
            If ((Request.Params("st") = "txtAVTasksState") And (oHashList.ContainsKey(AVT_STATE_KEY))) Then
                Response.Write(oHashList(AVT_STATE_KEY))
            End If
        End If

        Response.End()

    End Sub

    Private Sub InitTabs()
        FlatTabAVSMgt.IsVisible = m_IsAVS
        FlatTabAVSMgt.tabTitle = m_MyTranslation("tabBrisaTecServerManagement")
        FlatTabAVTasksMgr.IsVisible = m_IsAVT
        FlatTabAVTasksMgr.tabTitle = m_MyTranslation("tabManagementOfAVTasks")

        ' The chart and miscellaneous tabs appear only when the selected server is the machine
        ' running the page.
        FlatTabChartEngine.IsVisible = m_isCurrentServer
        FlatTabChartEngine.tabTitle = m_MyTranslation("tabChartEngine")

        FlatTabMisc.IsVisible = m_isCurrentServer
        FlatTabMisc.tabTitle = m_MyTranslation("tabMisc")
    End Sub

    Private Sub LoadOptions()

        ' Settings are stored as integers through Converter.ToInt and read back here as Booleans.
        If SyvonixCommon.Converter.ToBoolean(AppSettings(SyvonixCommon.AppSettings.eKey.AutoStartAVS)) Then
            m_isAutoRestartAVSChecked = " checked "
        End If
        If SyvonixCommon.Converter.ToBoolean(AppSettings(SyvonixCommon.AppSettings.eKey.AutoStartAVTasks)) Then
            m_isAutoRestartAVTasksChecked = " checked "
        End If
        If SyvonixCommon.Converter.ToBoolean(AppSettings(SyvonixCommon.AppSettings.eKey.AllowBinaryVersionChecking)) Then
            m_isAllowLiveUpdate = " checked "
        End If
        ' The manifest download button is disabled whenever binary version checking is off.
        If Not SyvonixCommon.Converter.ToBoolean(AppSettings(SyvonixCommon.AppSettings.eKey.AllowBinaryVersionChecking)) Then
            m_strButtonDownloadManifest = " disabled "
        End If
        If SyvonixCommon.Converter.ToBoolean(AppSettings(SyvonixCommon.AppSettings.eKey.AllowSyvonixTechSupport)) Then
            m_isAllowSupportAccount = " checked "
        End If

    End Sub

    Private Sub LoadChartOptions()

        ' Option 0 is always listed, and option 1 only when the license enables it. A stored
        ' ChartEngine of 1 without that license leaves no option selected.
        m_strCmbChartEngine = csFormatting.GetSelectOption(0, m_MyTranslation("optNevron"), (CInt(AppSettings(SyvonixCommon.AppSettings.eKey.ChartEngine)) = 0), "")
        'Dundas is chartEngine == 1
        If (mdUsefull.GetBoolean(SyvonixCommon.LicenseFactory.GetLicense.Item(SyvonixCommon.eLicenceInfo.DundasActivation))) Then
            m_strCmbChartEngine &= csFormatting.GetSelectOption(1, m_MyTranslation("optDundas"), (CInt(AppSettings(SyvonixCommon.AppSettings.eKey.ChartEngine)) = 1), "")
        End If

    End Sub

    Private Sub Execute()

        ' Only a POST carrying nAction runs a command; a plain GET just renders the page.
        If Request.HttpMethod = "POST" And Request.Params("nAction") <> String.Empty Then
            m_nActionId = CInt(Request.Params("nAction"))
        End If
        If m_nActionId <> eAction.None Then
            'For Special Case
            If m_nActionId = eAction.UnloadApplication Then
                ' Unloading is handled apart from the remote commands. The reconnect script for
                ' the parent window is flushed and the response closed before UnloadAppDomain, so
                ' the client receives it before the app domain is torn down.
                If IsValidPassword(Request.Params.Item("password")) Then
                    Response.Clear()
                    Response.Write("<script language=""javascript"">window.parent.p_wndMain.reconnection()</script>")
                    Response.Flush()
                    Response.Close()
                    csLog.Trace(csLog.eType.Infos, "Unload the application", "Unload the application", "ServiceManagement.Execute()")
                    System.Web.HttpRuntime.UnloadAppDomain()
                    Return
                Else
                    ' A bad password leaves the application running and only shows the message.
                    m_strErrorMessage = m_MyTranslation("MsgBadPassword")
                    Return
                End If
            End If

            Dim strAction As String = String.Empty
            ' Every command, including the AVTasks ones, goes through the AVS remote service.
            Dim oServiceTarget As SyvonixExchange.eRemoteService = SyvonixExchange.eRemoteService.AVS
            Select Case m_nActionId
                Case eAction.StartAVS
                    strAction = "StartAVS"
                Case eAction.StopAVS
                    strAction = "StopAVS"
                Case eAction.RestartAVS
                    strAction = "RestartAVS"
                Case eAction.StartAVTMgr
                    strAction = "StartAVTasks"
                Case eAction.StopAVTMgr
                    strAction = "StopAVTasks"
                Case eAction.RestartAVTMgr
                    strAction = "RestartAVTasks"
                Case eAction.SetSettings
                    ' Settings are saved locally first, then the remote side is told to reload
                    ' them.
                    ReloadSettings()
                    strAction = "ReloadSettings"
                Case eAction.DownloadManifest
                    strAction = "DwndManifest"
            End Select

            Dim oRemoteCall As SyvonixExchange.IRemoteCall = SyvonixExchange.RemoteFactory.GetRemoteCall(oServiceTarget)

            ' Root selections and a missing server use the overload without a server argument;
            ' otherwise the command goes to m_MyServer.
            If ((m_isRoot) Or IsNothing(m_MyServer)) Then
                oRemoteCall.Call(strAction)
            Else
                oRemoteCall.Call(m_MyServer, strAction)
            End If
        End If

    End Sub

    Private Sub ReloadSettings()

        ' Checkboxes are posted only when checked, so presence maps to Converter.ToInt(True) and
        ' absence to Converter.ToInt(False).
        AppSettings(SyvonixCommon.AppSettings.eKey.AutoStartAVS) = IIf(Request.Params("chkIsAutoStart") <> String.Empty, SyvonixCommon.Converter.ToInt(True), SyvonixCommon.Converter.ToInt(False))
        AppSettings(SyvonixCommon.AppSettings.eKey.AutoStartAVTasks) = IIf(Request.Params("chkIsAutoStartAVTasks") <> String.Empty, SyvonixCommon.Converter.ToInt(True), SyvonixCommon.Converter.ToInt(False))
        AppSettings(SyvonixCommon.AppSettings.eKey.AllowBinaryVersionChecking) = IIf(Request.Params("chkIsAllowLiveUpdate") <> String.Empty, SyvonixCommon.Converter.ToInt(True), SyvonixCommon.Converter.ToInt(False))
        AppSettings(SyvonixCommon.AppSettings.eKey.AllowSyvonixTechSupport) = IIf(Request.Params("chkAllowSupportAccount") <> String.Empty, SyvonixCommon.Converter.ToInt(True), SyvonixCommon.Converter.ToInt(False))
        ' Stored as the posted option value, 0 or 1 as listed by LoadChartOptions.
        AppSettings(SyvonixCommon.AppSettings.eKey.ChartEngine) = Request.Params("cmbChartEngine")

        ' Persists all five values at once; LoadOptions later in the same request reads them back.
        AppSettings.Save()

    End Sub

End Class
