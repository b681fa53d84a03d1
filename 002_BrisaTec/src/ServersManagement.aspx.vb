Partial Public Class ServersManagement
    Inherits System.Web.UI.Page

    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_strXmlDir As String = String.Empty
    ''' <summary>
    ''' Chosen from the posted action value in Page_Load. It stays None on a GET, which still loads
    ''' the server for display.
    ''' </summary>
    Protected m_nAction As eAction = eAction.None
    Protected m_nServerId As Integer = 0
    ''' <summary>
    ''' These strings are filled by LoadServer for the page markup. The checkbox fields hold "
    ''' checked" or stay empty, and the two list fields hold concatenated option markup.
    ''' </summary>
    Protected m_strServerName As String = String.Empty
    Protected m_strServerDescription As String = String.Empty
    Protected m_strServerType As String = String.Empty
    Protected m_strServerIP As String = String.Empty
    Protected m_strRootServers As String = String.Empty
    Protected m_nParentServerId As Integer = 0
    Protected m_strIsWebSite As String = String.Empty
    Protected m_strDisableSurveyBrowsing As String = String.Empty
    Protected m_strDisableAVS As String = String.Empty
    Protected m_nAVSPort As Integer = 0
    Protected m_nAVSTimeout As Integer = 0
    Protected m_nAVTPort As Integer = 0
    Protected m_nAVMPort As Integer = 0
    ''' <summary>
    ''' Set only when the password is rejected or Save fails; otherwise it stays empty.
    ''' </summary>
    Protected m_strErrorMessage As String = String.Empty

    Private m_MyServer As SyvonixExchange.IServer = Nothing

    ''' <summary>
    ''' The action is posted as its numeric value: 0 None, 1 LoadServer, 2 SaveServer. Reordering
    ''' the members changes what a posted number means.
    ''' </summary>
    Enum eAction
        None
        LoadServer
        SaveServer
    End Enum

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' A missing srv parameter comes back as Nothing, and VB's string comparison treats that as
        ' equal to String.Empty, so both missing and empty fall back to the current server.
        If Request.Params("srv") <> String.Empty Then
            ' Implicit string-to-Integer conversion, so text that is not a number throws here
            ' before any work is done.
            Dim nServerId As Integer = Request.Params("srv")
            m_MyServer = SyvonixExchange.ServerFactory.GetServer(nServerId)
        Else
            m_MyServer = SyvonixExchange.ServerFactory.GetCurrentServer
        End If

        If Request.HttpMethod = "POST" And Request.Params("action") <> String.Empty Then
            ' The posted text is converted to the enum, e.g. "2" gives SaveServer. A number
            ' outside 0 to 2 matches no Case below, so neither load nor save runs.
            m_nAction = Request.Params("action")
        End If
        Select Case m_nAction
            Case eAction.None
                LoadServer()
            Case eAction.LoadServer
                LoadServer()
            Case eAction.SaveServer
                SaveServer()
        End Select

        ' Runs after the load or save on every request, so anything saved above is already stored
        ' by the time it is called.
        WriteXmlsOfServers(True)
        ' Relative URL of the srvList folder inside the temp directory, prefixed with four
        ' parent-directory steps.
        m_strXmlDir = "../../../../" & SyvonixCommon.AppContext.GetPathAsUrl(SyvonixCommon.AppContext.GetTempDirectory & "srvList\")

    End Sub

    Private Sub LoadServer()
        ' With no server object, every display field keeps its initial value.
        If (IsNothing(m_MyServer)) = False Then

            ' The option index doubles as the server Type value: index 0 is live, 1 is test. E.g.
            ' Type 1 marks the second option selected, and a Type outside 0 to 1 selects none.
            Dim tServerTypes() As String = New String() {"optLiveServer", "optTestServer"}

            m_nServerId = m_MyServer.Id
            m_strServerName = m_MyServer.Name

            'Type
            m_strServerType = String.Empty
            For nCount As Integer = 0 To tServerTypes.Length - 1
                m_strServerType &= csFormatting.GetSelectOption(nCount, m_MyTranslation(tServerTypes(nCount)), nCount = m_MyServer.Type, "")
            Next

            m_strServerDescription = m_MyServer.Description
            m_strServerIP = m_MyServer.IPAddress
            ' Each flag becomes " checked" or empty, ready to drop into a checkbox tag.
            m_strIsWebSite = IIf(m_MyServer.BrisaTecWebSiteMode = SyvonixExchange.eBrisaTecWebSiteMode.Active, " checked", String.Empty)
            m_strDisableAVS = IIf(m_MyServer.BrisaTecServer.LoadingMode = SyvonixExchange.eComponentLoadingMode.Disabled, " checked", String.Empty)
            m_strDisableSurveyBrowsing = IIf(m_MyServer.DisableSurveyBrowsing = True, " checked", String.Empty)
            m_nAVSPort = m_MyServer.BrisaTecServer.Port
            m_nAVSTimeout = m_MyServer.BrisaTecServer.Timeout
            m_nAVTPort = m_MyServer.AVTasksManager.Port
            m_nAVMPort = m_MyServer.BrisaTecManager.Port
            m_nParentServerId = m_MyServer.ServerReferenceId
            Dim Server As SyvonixExchange.IServer
            Dim MyEnumRootServer As IEnumerator(Of SyvonixExchange.IServer)
            MyEnumRootServer = SyvonixExchange.ServerFactory.GetRootServerCollection.GetEnumerator
            ' Option 0 stands for having no parent and is never marked selected. When
            ' ServerReferenceId is 0 no option is flagged, so the browser shows this first one.
            m_strRootServers = csFormatting.GetSelectOption(0, m_MyTranslation("optServerRoot"), False, "")
            While MyEnumRootServer.MoveNext
                Server = MyEnumRootServer.Current
                ' Skips the server itself so it can never be offered as its own parent.
                If MyEnumRootServer.Current.Id <> m_MyServer.Id Then
                    m_strRootServers &= csFormatting.GetSelectOption(Server.Id, Server.Name, Server.Id = m_MyServer.ServerReferenceId, "")
                    Server = Nothing
                End If
            End While

        End If
    End Sub

    ''' <summary>
    ''' Applies the posted form to m_MyServer and puts parent, port and IP changes behind a
    ''' password. It then saves, restarts remote components whose port or parent changed, and always
    ''' ends by refilling the display fields.
    ''' </summary>
    Private Sub SaveServer()

        Dim strNewIP As String = Request.Params("txtIPAddress")
        ' CInt throws on non-numeric input, so a malformed port or parent id aborts the request
        ' before the server object is touched.
        Dim nNewAVSPort As Integer = CInt(Request.Params("txtAVSPort"))
        Dim nNewAVTPort As Integer = CInt(Request.Params("txtAVTPort"))
        Dim nNewAVMPort As Integer = CInt(Request.Params("txtAVMPort"))
        Dim nNewParentID As Integer = CInt(Request.Params("cmbReferenceId"))
        ' The change flags compare against the stored values before the assignments below
        ' overwrite them. Moving these lines later would make every flag False.
        Dim bAVSPortChanged As Boolean = nNewAVSPort <> m_MyServer.BrisaTecServer.Port
        Dim bAVTPortChanged As Boolean = nNewAVTPort <> m_MyServer.AVTasksManager.Port
        Dim bAVMPortChanged As Boolean = nNewAVMPort <> m_MyServer.BrisaTecManager.Port
        Dim bNewParentChanged As Boolean = nNewParentID <> m_MyServer.ServerReferenceId

        ' A new IP address is folded into the manager-port flag. That flag only feeds the password
        ' check, so an IP change also demands the password.
        If strNewIP <> m_MyServer.IPAddress Then
            bAVMPortChanged = True
        End If
        ' From here the in-memory object is edited before the password is checked. On a rejected
        ' password, LoadServer redisplays these unsaved edits.
        m_MyServer.IPAddress = strNewIP
        m_MyServer.BrisaTecServer.Port = nNewAVSPort
        m_MyServer.BrisaTecServer.Timeout = CInt(Request.Params("txtAVSTimeout"))
        ' A browser posts a checkbox only when it is checked, so an absent value means unchecked.
        If Request.Params("chkDisableAVS") <> String.Empty Then
            m_MyServer.BrisaTecServer.LoadingMode = SyvonixExchange.eComponentLoadingMode.Disabled
        Else
            ' Unchecking only re-enables a Disabled component: Shared when no parent is chosen
            ' (0), Specific otherwise, e.g. parent 5 gives Specific. A mode that was not Disabled
            ' is left unchanged.
            If m_MyServer.BrisaTecServer.LoadingMode = SyvonixExchange.eComponentLoadingMode.Disabled Then
                If nNewParentID = 0 Then
                    m_MyServer.BrisaTecServer.LoadingMode = SyvonixExchange.eComponentLoadingMode.Shared
                Else
                    m_MyServer.BrisaTecServer.LoadingMode = SyvonixExchange.eComponentLoadingMode.Specific
                End If
            End If
        End If


        m_MyServer.AVTasksManager.Port = nNewAVTPort
        m_MyServer.BrisaTecManager.Port = nNewAVMPort
        m_MyServer.ServerReferenceId = nNewParentID
        m_MyServer.Description = Request.Params("txtDescription")
        ' Values 0 and 1 match the option indexes built in LoadServer.
        m_MyServer.Type = CInt(Request.Params("cmbServerType"))

        If Request.Params("chkIsWebSite") <> String.Empty Then
            m_MyServer.BrisaTecWebSiteMode = SyvonixExchange.eBrisaTecWebSiteMode.Active
        Else
            m_MyServer.BrisaTecWebSiteMode = SyvonixExchange.eBrisaTecWebSiteMode.NotActive
        End If

        If Request.Params("chkDisableSurveyBrowsing") <> String.Empty Then
            m_MyServer.DisableSurveyBrowsing = True
        Else
            m_MyServer.DisableSurveyBrowsing = False
        End If

        ' Only parent, port or IP changes need the password. Description, type, timeout and the
        ' checkboxes save without it.
        If (bNewParentChanged Or bAVSPortChanged Or bAVTPortChanged Or bAVMPortChanged) Then
            If IsValidPassword(Request.Params.Item("password")) = False Then
                m_strErrorMessage = m_MyTranslation("MsgBadPassword")
                LoadServer()
                Return
            End If
        End If

        If m_MyServer.Save Then

            ' A port change alone restarts AVS on this server. A parent change, with or without a
            ' port change, uses the overload without a server argument, the same form
            ' ServiceManagement uses for root selections.
            If bAVSPortChanged And Not bNewParentChanged Then
                SyvonixExchange.RemoteFactory.GetRemoteCall(SyvonixExchange.eRemoteService.AVS).Call(m_MyServer, "RestartAVS")
            ElseIf bNewParentChanged Then
                SyvonixExchange.RemoteFactory.GetRemoteCall(SyvonixExchange.eRemoteService.AVS).Call("RestartAVS")
            End If
            ' Independent of the parent check, so a tasks-port change always triggers its own
            ' restart after a successful save.
            If bAVTPortChanged Then
                SyvonixExchange.RemoteFactory.GetRemoteCall(SyvonixExchange.eRemoteService.AVS).Call(m_MyServer, "RestartAVTasks")
            End If
        Else
            ' Falls back to this generic text when Save reports no exception.
            m_strErrorMessage = "Unknown error"
            If Not IsNothing(m_MyServer.LastException) Then
                m_strErrorMessage = m_MyServer.LastException.Message
            End If
            ' Re-fetches by the posted srv id, so the redisplay below starts from a fresh object
            ' instead of the rejected edits.
            m_MyServer = SyvonixExchange.ServerFactory.GetServer(CInt(Request.Params("srv")))
        End If

        ' Reached after both success and failure, so the form always reflects the current server
        ' object.
        LoadServer()
    End Sub

End Class
