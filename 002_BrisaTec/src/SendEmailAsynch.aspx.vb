Public Class SendEmailAsynch
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Public Enum eAction
        None = 0
        StartEmailing = 1
    End Enum

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_nAction As eAction = eAction.None
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Request.HttpMethod = "POST" And Request.Params("action") <> "" Then m_nAction = CInt(Request.Params("action"))
        Select Case m_nAction
            Case eAction.StartEmailing
                StartEmailing()
        End Select
    End Sub

    Private Sub StartEmailing()
        Dim oRemoteEmail As SyvonixExchange.IRemoteCall = SyvonixExchange.RemoteFactory.GetRemoteCall(SyvonixExchange.eRemoteService.AvTasksManager)
        Dim oParams As SyvonixCommon.HashList = New SyvonixCommon.HashList
        Call oParams.Add("emailing", Request.Params("userIds"))
        oRemoteEmail.Call("StartEmailing", oParams)
    End Sub
End Class
