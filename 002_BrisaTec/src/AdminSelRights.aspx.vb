Imports System
Imports System.ComponentModel
Imports System.IO

Imports SyvonixCommon
Imports SyvonixUsers

Partial Class AdminSelRights
    Inherits System.Web.UI.Page

#Region " Declarations "

    ''' <summary>
    ''' Action codes posted in the "action" form field. Only DeleteRight triggers any work here.
    ''' </summary>
    Private Enum eAction
        None = 0
        DeleteRight = 1
    End Enum

    Protected m_strErrorDescription As String
    Protected m_nErrorId As Integer = 0
    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected m_strContextualMenu As String = String.Empty
    Protected m_strXmlFileName As String = String.Empty

    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance

    Private AppSettings As AppSettings = AppSettings.GetInstance

    Private m_nActionId As eAction = eAction.None

#End Region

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

    ''' <summary>
    ''' Each load builds the menu script, handles an optional delete request, then writes a fresh
    ''' XML list of rights.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"

        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        GetContextualMenu()
        ' The action is read only from POST requests. Its number is cast to eAction unchecked, so
        ' a value outside the enum matches no branch and nothing is done.
        If Request.HttpMethod = "POST" And Request.Params.Item("action") <> String.Empty Then m_nActionId = CType(CInt(Request.Params.Item("action")), eAction)

        If m_nActionId = eAction.DeleteRight Then
            ' rightId must be numeric, or CInt throws.
            Dim nRightId As Integer = CInt(Request.Params.Item("rightId"))
            Dim oRight As New Right(nRightId)
            ' A successful delete is logged and traced to the report with the right's id. A
            ' failure is logged as a warning only when the right recorded an exception; otherwise
            ' nothing is written.
            If oRight.Delete Then
                csLog.Trace(csLog.eType.Infos, "Delete right " & oRight.Name, "Delete right " & oRight.Name, "BrisaTec.AdminSelRights.Load()")
                TraceInReport(csReportEvent.eEventType.DeleteRight, 0, oRight.Id, 0, 0)
            ElseIf Not IsNothing(oRight.LastException) Then
                csLog.Trace(csLog.eType.Warnings, "Cannot remove the right " & oRight.Name, oRight.LastException.Message, "BrisaTec.AdminSelRights.Load()")
            End If

        End If

        ' The list is built after any delete, so a right removed in this request is no longer
        ' included.
        CreateXmlListOfRight()
    End Sub


    ''' <summary>
    ''' Writes every right as one line under a ROOT element into a new temporary UTF-8 XML file. The
    ''' file's URL, prefixed with three parent-directory steps, is stored in m_strXmlFileName.
    ''' </summary>
    Private Sub CreateXmlListOfRight()
        Dim strXmlPathFile As String = AppContext.GetTempFile(".xml")
        m_strXmlFileName = "../../.." + AppContext.GetPathAsUrl(strXmlPathFile)

        Dim sw As New StreamWriter(strXmlPathFile, False, System.Text.Encoding.UTF8)
        sw.WriteLine("<ROOT>")

        Dim colRights As New RightCollection()
        Dim oRight As Right
        For Each oRight In colRights
            ' Each node gets the right's id and name, with "0" and an empty string for the other
            ' two arguments of GetXmlNodeListAsString.
            sw.WriteLine(GetXmlNodeListAsString(CStr(oRight.Id), oRight.Name, CStr(0), ""))
            oRight = Nothing
        Next

        sw.WriteLine("</ROOT>")
        sw.Close()

        colRights = Nothing
    End Sub

    ''' <summary>
    ''' Builds the context menu: Display, Add right, a separator, Refresh, another separator and
    ''' Remove. Each item is bound to a script function through its Action and looked up again by
    ''' the key it was added with.
    ''' </summary>
    Private Sub GetContextualMenu()
        Dim oJSMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")
        oJSMenu.MenuBarName = "MyContextMenu"
        oJSMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDisplay", m_MyTranslation.Item("mnuDisplay")))
        oJSMenu.Item("mnuDisplay").Action = "showRightProperties"

        oJSMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuAddRight", m_MyTranslation.Item("mnuAddRight")))
        oJSMenu.Item("mnuAddRight").IconSrc = "../../../Styles/Images/Icon16x/Right.png"
        oJSMenu.Item("mnuAddRight").Action = "addNewRight"

        oJSMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        oJSMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuRefreshList", m_MyTranslation.Item("mnuRefresh")))
        oJSMenu.Item("mnuRefreshList").Action = "refreshList"
        oJSMenu.Item("mnuRefreshList").IconSrc = "../../../Styles/Images/Icon16x/Refresh.png"

        oJSMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        oJSMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDelete", m_MyTranslation.Item("mnuRemove")))
        oJSMenu.Item("mnuDelete").IconSrc = "../../../Styles/Images/Icon16x/Delete.png"
        oJSMenu.Item("mnuDelete").Action = "deleteRight"
        m_strContextualMenu &= oJSMenu.GetJSMenu(False)
    End Sub

End Class
