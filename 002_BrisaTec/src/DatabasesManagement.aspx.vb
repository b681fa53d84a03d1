''' <summary>
''' Prepares the context menu for a page with two tabs, one for the main database and one for the
''' report database. Page_Load declares the MyContextMenu bar in script. GetContextualMenu then
''' appends a menu that opens or closes all tabs and toggles each tab, with both toggles starting
''' checked.
''' </summary>
Public Class DatabasesManagement
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
    Protected m_strContextualMenu As String = String.Empty


    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()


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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Contextual menu
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        GetContextualMenu()
    End Sub

    ''' <summary>
    ''' The two checkbox items share the ManageTabWithMenu action and differ only in their names,
    ''' mnuTab0 and mnuTab1.
    ''' </summary>
    Private Sub GetContextualMenu()
        Dim oJsMenu As csJSMenu
        oJsMenu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuTab", "mnuTab")
        ' Must equal the MyContextMenu variable declared in Page_Load's script prefix.
        oJsMenu.MenuBarName = "MyContextMenu"
        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuTabOpen", m_MyTranslation("mnuOpenAllTabs")))
        oJsMenu("mnuTabOpen").Action = "OpenAllTab"
        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuTabClose", m_MyTranslation("mnuCloseAllTabs")))
        oJsMenu("mnuTabClose").Action = "CloseAllTab"
        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab0", m_MyTranslation("tabMainDatabase")))
        oJsMenu("mnuTab0").Checked = True
        oJsMenu("mnuTab0").Action = "ManageTabWithMenu"
        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab1", m_MyTranslation("tabReportDatabase")))
        oJsMenu("mnuTab1").Checked = True
        oJsMenu("mnuTab1").Action = "ManageTabWithMenu"

        m_strContextualMenu &= oJsMenu.GetJSMenu(False)
    End Sub

End Class
