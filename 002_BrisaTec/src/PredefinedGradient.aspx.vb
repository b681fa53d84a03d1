Imports SyvonixCommon

Public Class PredefinedGradient
    Inherits System.Web.UI.Page
    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected Const m_cPredefinedGradientName As String = "White On Black;White On Red;White On Green;White On Blue;Red;Green;Blue;Sunset;Night Fall;Night Fall 2;Ocean 1;Ocean 2;Ocean 3;Ocean 4;Calm Water 1;Calm Water 2;Desert 1;Desert 2;Fire 1;Fire 2;Fog 1;Fog 2;Mahagony 1;Mahagony 2"
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance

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
        'Put user code to initialize the page here
    End Sub

End Class
