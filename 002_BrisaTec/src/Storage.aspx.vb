' Shows and saves the storage paths, links, help URL and toolbar title held in the shared
' AppSettings instance. Page_Load first builds the context menu script, then saves the posted
' fields when the request is a POST with isSave=true. It then always reloads the settings into
' m_MyConst for the page. Because saving comes before InitHashTableFromSettings, the page shows
' the values just saved.
Imports SyvonixCommon.AppSettings.eKey
Imports SyvonixCommon.AppSettings.eAJAXKey
Public Class Storage
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'REMARQUE : la procédure suivante est requise par le Concepteur Web Forms
    'Elle doit être placée dans le code HTML de la page Web Form .
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN : Cet appel de méthode est requis par le Concepteur Web Form ASP.NET
        'Ne le modifiez pas à l'aide de l'éditeur de code.
        InitializeComponent()
    End Sub

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    ''' <summary>
    ''' Stays Nothing until InitHashTableFromSettings runs at the end of Page_Load.
    ''' </summary>
    Protected m_MyConst As Hashtable = Nothing
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()
#End Region
    ''' <summary>
    ''' Holds JavaScript text that defines MyContextMenu and then appends the generated menu script.
    ''' </summary>
    Protected m_strContextualMenu As String = String.Empty
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance()
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CreateContextualMenu()
        ' Both conditions are evaluated, and saving needs a POST that carries isSave=true.
        If Request.HttpMethod = "POST" And Request.Params("isSave") = "true" Then
            SavePath()
        End If
        InitHashTableFromSettings()
    End Sub

    Private Sub InitHashTableFromSettings()
        ' A new table is created on each call, because Hashtable.Add throws on a key that already
        ' exists.
        m_MyConst = New Hashtable()
        ' Reloading first makes the values shown here match what is stored, including anything
        ' written by SavePath.
        AppSettings.Reload()
        m_MyConst.Add("BrisaTecPath", AppSettings(VistaPath))
        m_MyConst.Add("SyvonixCtrlPath", AppSettings(SyvonixCtrlPath))
        m_MyConst.Add("SyvonixBasePath", AppSettings(SyvonixBasePath))
        m_MyConst.Add("SyvonixQesPath", AppSettings(SyvonixQesPath))
        m_MyConst.Add("BrisaTecURLPath", AppSettings(VistaURLPath))
        m_MyConst.Add("URLOfApplication", AppSettings(URLOfApplication))
        m_MyConst.Add("URLForComment", AppSettings(URLForComment))
        m_MyConst.Add("URLForFAQ", AppSettings(URLForFAQ))
        m_MyConst.Add("URLForDownloadCenter", AppSettings(URLForDownloadCenter))
        m_MyConst.Add("URLOfWebSite", AppSettings(URLOfWebSite))
        m_MyConst.Add("URLForHelp", AppSettings(URLForHelp))
        ' The title is stored XML-encoded by SavePath, so it is decoded here before display.
        m_MyConst.Add("AppToolBarTitle", HtmlDecodeFromXml(AppSettings(AppToolBarTitle)))

        'Add Help URL
        m_MyConst.Add("HelpURLVista6", AppSettings(SyvonixCommon.AppSettings.eAJAXKey.HelpURL))
    End Sub

    ''' <summary>
    ''' VistaPath, SyvonixCtrlPath and SyvonixBasePath are shown but not written here. Every other
    ''' field is overwritten with the posted value as is.
    ''' </summary>
    Private Sub SavePath()
        AppSettings(SyvonixQesPath) = Request.Params("txtSyvonixQesPath")
        AppSettings(VistaURLPath) = Request.Params("txtBrisaTecURLPath")
        AppSettings(URLOfApplication) = Request.Params("txtURLOfApplication")
        AppSettings(URLForComment) = Request.Params("txtURLForComment")
        AppSettings(URLForFAQ) = Request.Params("txtURLForFAQ")
        AppSettings(URLForDownloadCenter) = Request.Params("txtURLForDownloadCenter")
        AppSettings(URLOfWebSite) = Request.Params("txtURLOfWebSite")
        AppSettings(URLForHelp) = Request.Params("txtURLForHelp")
        ' The title comes from the hidden field hdAppToolBarTitle and is XML-encoded before
        ' storage, the reverse of the decoding in InitHashTableFromSettings.
        AppSettings(AppToolBarTitle) = HtmlEncodeToXml(Request.Params("hdAppToolBarTitle"))
        AppSettings(SyvonixCommon.AppSettings.eAJAXKey.HelpURL) = Request.Params("txtHelpURLVista6")
        ' Save persists the values and Reload refreshes the shared instance before the event is
        ' traced.
        AppSettings.Save()
        AppSettings.Reload()
        ' Records a SaveStorageAndLink event, with zero passed for each numeric argument.
        TraceInReport(csReportEvent.eEventType.SaveStorageAndLink, 0, 0, 0, 0)
    End Sub

    Private Sub CreateContextualMenu()
        Dim ObjjsMenuBar As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuTab", "mnuTab")
        ' MenuBarName must match the "var MyContextMenu" declared in the script prefix below,
        ' which the generated script comes after.
        ObjjsMenuBar.MenuBarName = "MyContextMenu"
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu += "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu += "var MyContextMenu = new MenuBar;"
        ObjjsMenuBar.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuTabOpen", m_MyTranslation("mnuOpenAllTabs")))
        ObjjsMenuBar("mnuTabOpen").Action = "OpenAllTab"
        ObjjsMenuBar.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuTabClose", m_MyTranslation("mnuCloseAllTabs")))
        ObjjsMenuBar("mnuTabClose").Action = "CloseAllTab"
        ObjjsMenuBar.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        ' The three checkbox items mnuTab0 to mnuTab2 all start checked and share the
        ' ManageTabWithMenu action.
        ObjjsMenuBar.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab0", m_MyTranslation("tabPhysicalPath")))
        ObjjsMenuBar("mnuTab0").Checked = True
        ObjjsMenuBar("mnuTab0").Action = "ManageTabWithMenu"
        ObjjsMenuBar.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab1", m_MyTranslation("tabLinks")))
        ObjjsMenuBar("mnuTab1").Checked = True
        ObjjsMenuBar("mnuTab1").Action = "ManageTabWithMenu"
        ObjjsMenuBar.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab2", m_MyTranslation("tabOtherProperties")))
        ObjjsMenuBar("mnuTab2").Checked = True
        ObjjsMenuBar("mnuTab2").Action = "ManageTabWithMenu"
        m_strContextualMenu += ObjjsMenuBar.GetJSMenu(False)
    End Sub
End Class
