Public Class ImportWeighting
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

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

    Protected WithEvents MyBaseline As VBaseline
    Protected WithEvents tblList As System.Web.UI.WebControls.Table
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_nSurveyId As Integer = 0
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_nSurveyId = CType(Request.Params("SurveyId"), Integer)

        'Init Baseline
        MyBaseline.Title = Me.m_MyTranslation("frmWeightingImportation")
        MyBaseline.Description = Me.m_MyTranslation("lblWeightingImportationDescription")
        MyBaseline.IconSrc = "../../../styles/images/Icon32x/Weighting.png"
    End Sub

End Class
