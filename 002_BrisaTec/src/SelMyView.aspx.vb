Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class SelMyView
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

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_nSurveyId As Integer = 0
    Protected m_strContextualMenu As String = String.Empty
    Protected m_strXmlPath As String = String.Empty
    Private m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    ''' <summary>
    ''' Builds the profile context menu script, then picks the question set for the tree and stores
    ''' it in WebCache under "TvwMyView", the key SelMyViewAsynch reads back when saving.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Page.EnableViewState = False

        'Initialise le menu contextuel
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        m_strContextualMenu &= "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"

        m_strContextualMenu &= csMenu.GetProfileMenu("../../../")

        'Génération du Xml 
        Dim myView As Analysis.UserData.IProfileQuestions
        myView = Analysis.UserData.ProfileQuestionsFactory.GetMyView()

        ' When there is no saved view, the full question collection from QuestionFactory is cached
        ' and no XML is generated, so m_strXmlPath stays empty.
        If IsNothing(myView) Then
            SyvonixCommon.WebCache.SetValue("TvwMyView", SyvonixSurvey.QuestionFactory.GetCollection)
        Else
            ' Each view gets its own folder under the temp directory, e.g. view 42 gives
            ' "Profile42\", and GenerateXml writes into that folder.
            Dim strPath As String = SyvonixCommon.AppContext.GetTempDirectory & String.Format("Profile{0}", myView.Id) & "\"
            Dim QuestionCollection As SyvonixSurvey.IQuestionCollection = myView.GetQuestions

            SyvonixSurvey.SurveyStructure.GenerateXml(QuestionCollection, strPath)
            ' This uses a "../.." prefix, one level shorter than the temp file URLs built by the
            ' sibling pages.
            m_strXmlPath = "../.." & SyvonixCommon.AppContext.GetPathAsUrl(strPath)

            SyvonixCommon.WebCache.SetValue("TvwMyView", QuestionCollection)
        End If

    End Sub

End Class
