Imports SyvonixCommon
''' <summary>
''' Shows a single titled tab panel and takes no action from the request.
''' </summary>
Public Class TasksManagement
    Inherits System.Web.UI.Page
    Protected m_MyTranslation As Translation = AppContext.GetTranslation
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
    Protected m_strContextualMenu As String = ""
    Protected FlatTabTasks As FlatTab
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()
#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Declares an empty MyContextMenu bar in the page script. This page adds no items to it.
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu += "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu += "var MyContextMenu = new MenuBar;"
        FlatTabTasks.tabTitle = m_MyTranslation("tabTasksAdmin")
    End Sub

End Class
