Option Strict On

Imports SyvonixCommon

Public Class TasksManagementIFrame
    Inherits System.Web.UI.Page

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

    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected m_strContextualMenu As String = String.Empty
    Protected m_nAction As eAction = eAction.None
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()
    Public Property m_nSurveyId As Integer = 0

    ''' <summary>
    ''' Builds the menu script, runs the posted action, then lists the tasks; the surveyid filter is
    ''' read only after the action, and GetStatus returns before either step.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '15/09/05 Header popup menu
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        GetContextualMenu()
        '/15/09/05

        If Request.Params("Action") <> "" Then m_nAction = CType(Request.Params("Action"), eAction)
        ' Action holds the numeric value of eAction as a string, e.g. "3" selects GetStatus.
        Select Case m_nAction
            Case eAction.DeleteTask
                DeleteTask()
            Case eAction.StartTask
                StartTask()
            Case eAction.GetStatus
                GetStatus()
                ' GetStatus has already ended the response, so the task list must not be rendered.
                Exit Sub
        End Select
        ' Without a surveyid the filter stays 0, and every task is listed.
        If Request.Params("surveyid") <> String.Empty Then
            m_nSurveyId = CInt(Request.Params("surveyid"))
        End If
        LoadTasks()
    End Sub

    ''' <summary>
    ''' Answers a polling request with an array of object literals, one per task across all surveys,
    ''' holding id, CSS class and the last and next run texts; Response.Clear drops anything already
    ''' buffered, and Response.End stops the page so nothing else is written.
    ''' </summary>
    Private Sub GetStatus()
        Response.Clear()
        Response.Write("[")
        Dim MyItems As SyvonixProcess.ITaskCollection = SyvonixProcess.TasksFactory.GetCollection()
        Dim strResultJSON As String = String.Empty
        For Each MyItem As SyvonixProcess.ITask In MyItems
            'Status
            Dim strStatus As String = String.Empty
            ' Disabled is checked before running, so a disabled task is red even while it runs.
            If MyItem.IsDisabled Then
                strStatus = "ItemRed"
            ElseIf MyItem.IsRunning Then
                strStatus = "ItemGreen"
            Else
                strStatus = "ItemBlue"
            End If

            'Get Last execution in string value
            Dim strLastExecution As String = String.Empty
            ' A last run is shown only for an enabled task with a defined frequency and a stored
            ' time above zero; times are OLE Automation date numbers, converted by
            ' Date.FromOADate.
            If Not MyItem.IsDisabled And MyItem.Periodicity.Frequence <> SyvonixCommon.eFrequence.Undefined And MyItem.LastExecution > Nothing Then
                Dim dtLatestTime As Date = Date.FromOADate(MyItem.LastExecution)
                strLastExecution = dtLatestTime.ToString("dd/MM/yyyy HH:mm")
            End If

            'Get Next execution in string value
            Dim strNextExecution As String = String.Empty
            ' Unlike LoadTasks, the next run is shown here without checking the frequency, and a
            ' running survey inversion adds its progress, e.g. the running caption followed by
            ' (40%).
            If Not MyItem.IsDisabled Then
                If MyItem.IsRunning Then
                    strNextExecution = m_MyTranslation("lblRunning")
                    If MyItem.Type = SyvonixProcess.eTaskType.InverseSurvey Then
                        Dim MySurveyState As SyvonixSurvey.ISurveyState = SyvonixSurvey.SurveyFactory.GetSurvey(MyItem.SurveyId).GetSurveyState
                        strNextExecution &= " (" & MySurveyState.InversionProgress & "%)"
                    End If
                ElseIf MyItem.NextExecution > Nothing Then
                    Dim dtNextTime As Date = Date.FromOADate(MyItem.NextExecution)
                    strNextExecution = dtNextTime.ToString("dd/MM/yyyy HH:mm")
                End If
            End If

            ' A comma goes before every object but the first; the keys are unquoted, so the output
            ' is a script literal rather than strict JSON.
            If strResultJSON.Length > 0 Then strResultJSON &= ","
            strResultJSON &= "{"
            strResultJSON &= "id :" & MyItem.Id.ToString() & ","
            strResultJSON &= "className : """ & strStatus & ""","
            strResultJSON &= "lastExecution : """ & strLastExecution & ""","
            strResultJSON &= "nextExecution : """ & strNextExecution & """"
            strResultJSON &= "}"
        Next
        Response.Write(strResultJSON)
        Response.Write("]")
        Response.End()
    End Sub

    ''' <summary>
    ''' Binds one Hashtable per task to rptTasks, keyed TaskId, Caption, Type, ClassName,
    ''' LastExecution and NextExecution, which the repeater template reads by name.
    ''' </summary>
    Private Sub LoadTasks()
        Dim items As New ArrayList

        Dim MyItems As SyvonixProcess.ITaskCollection = SyvonixProcess.TasksFactory.GetCollection()
        For Each MyItem As SyvonixProcess.ITask In MyItems
            ' A nonzero survey id keeps only that survey's tasks.
            If m_nSurveyId <> 0 And MyItem.SurveyId <> m_nSurveyId Then
                Continue For
            End If

            With MyItem
                Dim item As Hashtable = New Hashtable()
                item.Add("TaskId", .Id)
                item.Add("Caption", .Name)

                If .Type = SyvonixProcess.eTaskType.None Then
                    item.Add("Type", m_MyTranslation("optNoneF"))
                Else
                    'Get Type in string value
                    Dim strType As String = CStr(IIf(.Type <> SyvonixProcess.eTaskType.BackupSurvey, m_MyTranslation("lblTasks" & CInt(.Type).ToString), "Reload survey data"))
                    item.Add("Type", strType)
                End If

                'Status
                If .IsDisabled Then
                    item.Add("ClassName", "ItemRed")
                ElseIf .IsRunning Then
                    item.Add("ClassName", "ItemGreen")
                Else
                    item.Add("ClassName", "ItemBlue")
                End If

                'Get Last execution in string value
                Dim strLastExecution As String = String.Empty
                Dim strNextExecution As String = String.Empty
                ' Both run texts stay empty for a disabled task or one whose frequency is
                ' undefined.
                If Not .IsDisabled And .Periodicity.Frequence <> SyvonixCommon.eFrequence.Undefined Then
                    If .LastExecution > Nothing Then
                        Dim dtLatestTime As DateTime = Date.FromOADate(MyItem.LastExecution)
                        strLastExecution = dtLatestTime.ToString("dd/MM/yyyy HH:mm")
                    End If

                    'Get Next execution in string value
                    If .IsRunning Then
                        strNextExecution = m_MyTranslation("lblRunning")
                    ElseIf .NextExecution > Nothing Then
                        strNextExecution = Date.FromOADate(.NextExecution).ToString("dd/MM/yyyy HH:mm")
                    End If
                End If

                'Load datas on Items list
                item.Add("LastExecution", strLastExecution)
                item.Add("NextExecution", strNextExecution)
                items.Add(item)
            End With
        Next

        rptTasks.DataSource = items
        rptTasks.DataBind()
    End Sub


    ''' <summary>
    ''' Asks the scheduler service to start the task with the posted id; the result of the call is
    ''' not read, so the page just lists the tasks again.
    ''' </summary>
    Private Sub StartTask()
        Dim params As HashList = New HashList()
        params.Add("taskId", CInt(Request.Params("TaskId")))

        Dim remote As SyvonixExchange.IRemoteCall = SyvonixExchange.RemoteFactory.GetRemoteCall(SyvonixExchange.eRemoteService.Scheduler)
        remote.Call("StartTask", params)
    End Sub

    Private Sub DeleteTask()
        ' Deletes the task with the posted TaskId and, on failure, turns its exception message
        ' into text that can sit inside a double-quoted script string.
        Dim MyTask As SyvonixProcess.ITask = SyvonixProcess.TasksFactory.GetTask(CInt(Request.Params("TaskId")))
        If Not MyTask.Delete Then
            m_nErrorId = -1
            m_strErrorDescription = MyTask.LastException.Message
            ' Line breaks become HTML breaks so the message keeps its layout when shown as markup.
            m_strErrorDescription = m_strErrorDescription.Replace(vbCrLf, "<br>")
            ' Backslashes are doubled before quotes are escaped; the reverse order would double
            ' the backslash added to each quote, e.g. a"b would end up as a\\"b.
            m_strErrorDescription = m_strErrorDescription.Replace("\", "\\")
            m_strErrorDescription = m_strErrorDescription.Replace("""", "\""")
        End If
    End Sub

    ''' <summary>
    ''' Each item's Action names the client function it runs; Separator entries take empty names.
    ''' </summary>
    Private Sub GetContextualMenu()
        '15/09/05 popup menu
        Dim mnu As csJSMenu
        mnu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuTask", "mnuTask")
        mnu.MenuBarName = "MyContextMenu"

        '-----------------------------
        mnu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuNew", m_MyTranslation("mnuNew")))
        mnu("mnuNew").IconSrc = "../../../../Styles/Images/Icon16x/Task.png"
        mnu("mnuNew").Action = "NewTask"

        '-----------------------------
        mnu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        '-----------------------------
        mnu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuStartTaskNow", m_MyTranslation("mnuStartTaskNow")))
        mnu("mnuStartTaskNow").Action = "startTask"

        '-----------------------------
        mnu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        '-----------------------------
        mnu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDelete", m_MyTranslation("mnuRemove")))
        mnu("mnuDelete").IconSrc = "../../../../Styles/Images/Icon16x/Delete.png"
        mnu("mnuDelete").Action = "DeleteTask"

        '-----------------------------
        mnu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        '-----------------------------
        mnu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuProperties", m_MyTranslation("mnuProperties")))
        mnu("mnuProperties").IconSrc = "../../../../Styles/Images/Icon16x/Settings.png"
        mnu("mnuProperties").Action = "ShowProperties"

        '-----------------------------
        m_strContextualMenu &= mnu.GetJSMenu(False)
        '/15/09/05
    End Sub

    ''' <summary>
    ''' These are the values posted in Action; GetStatus is the polling request that returns only
    ''' the status array.
    ''' </summary>
    Enum eAction
        None = 0
        DeleteTask = 1
        StartTask = 2
        GetStatus = 3
    End Enum

End Class
