Option Strict Off
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Class SelMyViewAsynch
    Inherits Page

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
    ''' These values match the numeric "Action" string the client posts, e.g. "2" maps to
    ''' eSaveAndReload.
    ''' </summary>
    Public Enum eAction As Integer
        eNone = 0
        eSave = 1
        eSaveAndReload = 2
    End Enum

    Protected m_nAction As eAction = eAction.eNone
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Private m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Page.EnableViewState = False

        ' Only a POST with a non-empty Action triggers a save; CType throws on a non-numeric
        ' value.
        If Request.HttpMethod = "POST" And Request.Params("Action") <> "" Then
            m_nAction = CType(Request.Params("Action"), eAction)
        End If

        ' Both actions run the same save; nothing in this class differs for eSaveAndReload.
        Select Case m_nAction
            Case eAction.eSave
                SaveMyView()
            Case eAction.eSaveAndReload
                SaveMyView()
        End Select

    End Sub

    ''' <summary>
    ''' Persists the question collection that SelMyView stored in WebCache under "TvwMyView", so
    ''' SelMyView must have stored it first for there to be anything to save.
    ''' </summary>
    Private Sub SaveMyView()
        Analysis.UserData.ProfileQuestionsFactory.SaveMyView(CType(SyvonixCommon.WebCache.GetValue("TvwMyView"), SyvonixSurvey.IQuestionCollection))
    End Sub

End Class
