Public Class SelVariables
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
    Protected m_nLevelId As Integer = 1
    Protected m_strXmlPath As String = String.Empty
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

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
        Page.EnableViewState = False

        If Request.Params("LevelId") <> "" Then m_nLevelId = CInt(Request.Params("LevelId"))

        ' The user's saved calculated questions of the level, as the tree TvwVariables that the panels copy from
        Dim MySurvey As SyvonixSurvey.ISurvey = SyvonixCommon.AppContext.GetSurvey()
        If IsNothing(MySurvey) Then Exit Sub
        Dim MyVariables As SyvonixSurvey.IQuestionCollection = SyvonixSurvey.QuestionFactory.GetCollection()
        For Each MyVariable As SyvonixSurvey.ICalculatedQuestion In SyvonixSurvey.CalculatedQuestionFactory.GetCollection(MySurvey.Id, SyvonixCommon.AppContext.GetUser())
            If MyVariable.LevelId = m_nLevelId Then MyVariables.Add(CType(MyVariable, SyvonixSurvey.IQuestion))
        Next
        Dim strFolderPath As String = SyvonixCommon.AppContext.GetTempDirectory() & "Variables\"
        SyvonixSurvey.SurveyStructure.GenerateXml(MyVariables, strFolderPath)
        m_strXmlPath = "../.." & SyvonixCommon.AppContext.GetPathAsUrl(strFolderPath)
        SyvonixCommon.WebCache.SetValue("TvwVariables", MyVariables)

    End Sub
End Class
