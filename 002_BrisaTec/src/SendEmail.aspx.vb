Public Class SendEmail
    Inherits System.Web.UI.Page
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
    '   ==========DECLARATION============================
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_nItemType As Integer = 0
    Protected m_nItemId As Integer = 0
    Protected WithEvents MyBaseline As VBaseline
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance


    '   ==========SUBROUTINES============================
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        MyBaseline.Title = m_MyTranslation("frmDoEmailing")
        MyBaseline.IconSrc = "../../../Styles/Images/Icon32x/Email.png"
        If Request.Params("type") <> "" Then m_nItemType = CInt(Request.Params("type"))
        If Request.Params("id") <> "" Then m_nItemId = CInt(Request.Params("id"))
    End Sub

End Class
