Option Explicit On 
Option Strict On

Imports SyvonixDAL
Imports SyvonixCommon.AppContext
Imports SyvonixCommon.AppConstants
Imports SyvonixCommon.WebAppHelper
Imports SyvonixUsers

''' <summary>
''' Summary description for TasksList
''' </summary>
Partial Public Class TasksListIFrame
    Inherits System.Web.UI.Page

    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty

    Protected m_MyTranslation As SyvonixCommon.Translation = GetTranslation()
    Protected m_nSurveyId As Integer = 0

    Private m_MyUser As User = GetUser()
    Protected m_nUserId As Integer = m_MyUser.Id

    ''' <summary>
    ''' Stays None unless a non-empty Action parameter arrives, so a plain request only lists tasks.
    ''' </summary>
    Protected m_nAction As eAction = eAction.None
    ''' <summary>
    ''' The numeric values match the Action query parameter, so Action=1 requests a delete of the
    ''' task given by TaskId.
    ''' </summary>
    Public Enum eAction As Integer
        None = 0
        Delete = 1
    End Enum

    ''' <summary>
    ''' JavaScript source built in two steps: Page_Load writes the setup lines, then
    ''' CreateContextualMenu appends the menu definition.
    ''' </summary>
    Protected m_strContextualMenu As String
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

    End Sub
    
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        m_nSurveyId = CInt(Request.Params("SurveyId"))

        ' A missing parameter gives Nothing, which VB string comparison treats as equal to "", so
        ' the cast is skipped; a non-numeric value makes CInt throw.
        If Request.Params("Action") <> "" Then
            m_nAction = CType(CInt(Request.Params("Action")), eAction)
        End If

        ' A number outside the enum casts without error but matches no Case, so neither the list
        ' nor a delete runs and rptTasks is left unbound.
        Select Case m_nAction
            Case eAction.None
                LoadList()
            Case eAction.Delete
                DeleteTask()
        End Select

        ' This line assigns rather than appends, so it must run before CreateContextualMenu; in
        ' the other order the menu definition would be overwritten.
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu = m_strContextualMenu & "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu = m_strContextualMenu & "var MyContextMenu = new MenuBar;"

		CreateContextualMenu()
	End Sub

    Private Sub LoadList()

        Dim TasksList As New ArrayList
        ' Holds only the current user's tasks, already ordered by name by the collection's query.
        Dim TasksCol As New csTasksCollection(Me.m_MyUser.Id)

        Dim i As Integer
        Dim oHashTable As Hashtable

        'Bind data with rptTasks
        For i = 0 To TasksCol.Count - 1
            oHashTable = New Hashtable
            Dim objTasks As csTasks = TasksCol(i)

            oHashTable = New Hashtable
            oHashTable.Add("TaskId", objTasks.Id)
            oHashTable.Add("Caption", objTasks.Name)
            oHashTable.Add("Description", objTasks.Description)

            ' A task with type None shows the translated "none" label, and any other task shows
            ' its enum value.
            If objTasks.Type = csTasks.eType.None Then
                oHashTable.Add("Type", m_MyTranslation("optNoneF"))
            Else
                oHashTable.Add("Type", objTasks.Type)
            End If

            ' The CSS class shows the disabled state in the list: ItemRed for disabled tasks and
            ' ItemBlue for the rest.
            If objTasks.isDisabled Then
                oHashTable.Add("ClassName", "ItemRed")
            Else
                oHashTable.Add("ClassName", "ItemBlue")
            End If

            TasksList.Add(oHashTable)
            objTasks = Nothing
        Next

        ' Each Hashtable is one repeater row, with the keys TaskId, Caption, Description, Type and
        ' ClassName.
        rptTasks.DataSource = TasksList
        rptTasks.DataBind()

    End Sub

    Private Sub DeleteTask()
        Dim Task As New csTasks(CInt(Request.Params("TaskId")))
        ' When Delete returns False, m_nErrorId becomes -1 and the message is stored in a form
        ' that can go straight into JavaScript.
        If Task.Delete = False Then
            m_nErrorId = -1
            m_strErrorDescription = Task.GetError.MessageForJS
        Else
            ' After a successful delete, SyvonixAnalysis is asked to run "ReloadPool".
            SyvonixExchange.RemoteFactory.GetRemoteCall(SyvonixExchange.eRemoteService.SyvonixAnalysis).Call("ReloadPool")
        End If
        ' The list is rebuilt on success and on failure alike, so the repeater always shows the
        ' tasks that exist after the attempt.
        LoadList()
    End Sub

    Private Sub CreateContextualMenu()
        ' Items are found again by key, such as "mnuNew", to set their icon and Action; each
        ' Action string is passed into the generated menu script.
        Dim MainMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuMain", "mnuMain")
        MainMenu.MenuBarName = "MyContextMenu"

        'Création d'une tâche
        MainMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuNew", m_MyTranslation("mnuNew")))
        MainMenu("mnuNew").IconSrc = "../../../Styles/Images/Icon16x/New.png"
        MainMenu("mnuNew").Action = "AddTask"

        'Modification d'une tâche
        MainMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuEdit", m_MyTranslation("mnuModify")))
        MainMenu("mnuEdit").Action = "ShowProperties"
        MainMenu("mnuEdit").IconSrc = "../../../Styles/Images/Icon16x/Edit.png"

        'Ligne de séparation
        MainMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        'Suppression d'une tâche
        MainMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDelete", m_MyTranslation("mnuRemove")))
        MainMenu("mnuDelete").IconSrc = "../../../Styles/Images/Icon16x/Delete.png"
        MainMenu("mnuDelete").Action = "DeleteTask"

        ' The menu script is appended after the setup lines that Page_Load wrote.
        m_strContextualMenu = m_strContextualMenu & MainMenu.GetJSMenu(False)
    End Sub

End Class
