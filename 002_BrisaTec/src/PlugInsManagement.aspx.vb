Partial Class PlugInsManagement
    Inherits System.Web.UI.Page

    Protected m_nAction As eAction = eAction.None
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
    Protected m_strContextualMenu As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents fltPlugInsList As FlatTab
    Protected m_strXmlListPath As String = ""
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        fltPlugInsList.isFirst = True
        fltPlugInsList.tabTitle = m_MyTranslation("tabPlugInsList")

        'Init the contextual menu
        m_strContextualMenu = "var MyContextMenu = new MenuBar;"
        m_strContextualMenu &= "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        CreateContextualMenu()

        If Request.Params("nAction") <> "" Then
            m_nAction = CType(Request.Params("nAction"), eAction)
        End If

        '****************************************************
        ' Manage the action to do a the page loading
        '****************************************************
        Select Case m_nAction
            Case eAction.Delete
                DeletePlugIn()
        End Select

        CreatePlugInsList()
    End Sub

    Private Sub CreatePlugInsList()
        Dim plugInsCollection As New csPlugInCollection
        Dim strXmlContent As String = plugInsCollection.ToXml()

        Dim strFileName As String = SyvonixCommon.AppContext.GetTempFile(".xml")
        Dim sw As New System.IO.StreamWriter(strFileName, False, System.Text.Encoding.UTF8)
        sw.Write(strXmlContent)
        sw.Close()

        ' Must translate the physical path into an web url path for the client
        ' The physical path should always begin with the root path + /Output/
        m_strXmlListPath = "../../../.." & SyvonixCommon.AppContext.GetPathAsUrl(strFileName)
    End Sub

    '******************************************************
    ' Delete a plug-in
    '******************************************************
    Private Sub DeletePlugIn()
        Dim nPlugInId As Integer = CType(Request.Params("PlugInId"), Integer)
        Dim MyPlugIn As New csPlugIn(nPlugInId)
        MyPlugIn.Delete(True)
    End Sub

    '*************************************************************
    ' Contextual menu
    '*************************************************************
    Private Sub CreateContextualMenu()
        Dim MyMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuPlugIn", "mnuPlugIn")
        MyMenu.MenuBarName = "MyContextMenu"

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuNew", m_MyTranslation("mnuNew")))
        MyMenu("mnuNew").IconSrc = "../../../../Styles/Images/Icon16x/Email.png"
        MyMenu("mnuNew").Action = "newPlugIn"

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuRemove", m_MyTranslation("mnuRemove")))
        MyMenu("mnuRemove").IconSrc = "../../../../Styles/Images/Icon16x/Delete.png"
        MyMenu("mnuRemove").Action = "deletePlugIn"

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuProperties", m_MyTranslation("mnuProperties")))
        MyMenu("mnuProperties").IconSrc = "../../../../Styles/Images/Icon16x/Settings.png"
        MyMenu("mnuProperties").Action = "showProperties"

        m_strContextualMenu &= MyMenu.GetJSMenu(False)
    End Sub

    Enum eAction
        None
        Delete
    End Enum

End Class
