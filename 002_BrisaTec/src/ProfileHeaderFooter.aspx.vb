Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Header and footer tab of the settings dialog. Nothing is computed on the server; only the
''' translation and helper members are prepared.
''' </summary>
Public Class ProfileHeaderFooter
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected m_MyTranslation As SyvonixCommon.Translation = AppContext.GetTranslation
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

    ''' <summary>
    ''' Intentionally empty: this page sets no server-side values on load.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub
End Class
