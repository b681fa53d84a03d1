''' <summary>
''' cette page sert de pont entre le serveur et le client
''' </summary>
Public Class SelProfilesIFrame
    Inherits System.Web.UI.Page

    Protected m_strErrorDescription As String
    Protected m_nErrorId As Int32 = 1
    Protected m_nAction As eActionId = eActionId.None
    Protected m_strContextualMenu As String = String.Empty
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected WithEvents frmProfileIFrame As System.Web.UI.HtmlControls.HtmlForm
    Protected m_nNextProfileToLoad As Integer = -2
    Protected m_strFilePath As String = String.Empty

    Private m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance
    Private m_MyProfile As Analysis.UserData.IProfileQuestions = Nothing
    Private m_MyQuestions As SyvonixSurvey.IQuestionCollection = Nothing
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

    Enum eActionId
        None = 0
        LoadProfile
        SaveProfile
        DeleteProfile
        SaveAndReloadProfile
    End Enum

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
        'Put user code to initialize the page here
        If Request.Params("ActionId") <> String.Empty Then m_nAction = CInt(Request.Params("ActionId"))
        'The list opens and removes a profile by GET; saves come by POST only
        If Request.HttpMethod <> "POST" And (m_nAction = eActionId.SaveProfile Or m_nAction = eActionId.SaveAndReloadProfile) Then m_nAction = eActionId.LoadProfile
        If Request.Params("ProfileId") <> String.Empty Then m_MyProfile = Analysis.UserData.ProfileQuestionsFactory.GetProfile(CInt(Request.Params("ProfileId")))

        Select Case m_nAction
            Case eActionId.None
                LoadProfile()
            Case eActionId.LoadProfile
                LoadProfile()
            Case eActionId.SaveProfile, eActionId.SaveAndReloadProfile
                SaveProfile()
            Case eActionId.DeleteProfile
                DeleteProfile()
        End Select

        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        m_strContextualMenu &= "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= csMenu.GetProfileMenu("../../../")
    End Sub

    ''' <summary>
    ''' Charge les questions d'un profile
    ''' </summary>
    Private Sub LoadProfile()
        Dim nProfileId As Integer = 0

        If Not IsNothing(m_MyProfile) AndAlso m_MyProfile.Id <> 0 Then
            nProfileId = m_MyProfile.Id
            m_MyQuestions = m_MyProfile.GetQuestions
        Else
            ' cas du Nouveau profil
            m_MyQuestions = SyvonixSurvey.QuestionFactory.GetCollection()
        End If

        '-- Sauvegarde dans son propre xml --
        Dim strFolderPath As String = SyvonixCommon.AppContext.GetTempDirectory() & String.Format("Profile{0}", nProfileId) & "\"
        ' sauvegarde dans son propre xml
        SyvonixSurvey.SurveyStructure.GenerateXml(m_MyQuestions, strFolderPath)
        m_strFilePath = "../.." & SyvonixCommon.AppContext.GetPathAsUrl(strFolderPath)
        'ajout d'un clé dans la webcache pour le profile en cours de modif
        SyvonixCommon.WebCache.SetValue("TvwMyProfile", m_MyQuestions)
    End Sub

    ''' <summary>
    ''' Sauvegarde un nouveau Profile ou un existant
    ''' </summary>
    Private Sub SaveProfile()
        Dim oMyQuestions As SyvonixSurvey.IQuestionCollection = SyvonixCommon.WebCache.GetValue("TvwMyProfile")
        Dim bIsNewProfile As Boolean = False

        If Request.Params("NextProfileToLoad") <> "" Then
            m_nNextProfileToLoad = Request.Params("NextProfileToLoad")
        End If
        ' fait la modif sur l'objet Profil
        m_MyProfile.Name = Trim(Request.Params("ProfileName"))
        m_MyProfile.Definition = Request.Params("ProfileDefinition")
        Dim survey As SyvonixSurvey.ISurvey = SyvonixCommon.AppContext.GetSurvey()
        If IsNothing(survey) Then
            m_nErrorId = -1
            m_strErrorDescription = "The survey was not defined in the context"
            Exit Sub
        End If
        m_MyProfile.SurveyId = survey.Id

        If m_MyProfile.Id = 0 Then ' profile inexistant
            bIsNewProfile = True
            ' valeur par défault
            m_MyProfile.ApplyTo = 1
        End If

        ' met à jour la valeur la plus récente de Apply To dans le web form
        If Request.Params("ApplyTo") <> String.Empty Then m_MyProfile.ApplyTo = CInt(Request.Params("ApplyTo"))

        ' sauvegarde le profil
        If m_MyProfile.Save(oMyQuestions) Then
            ' en cas de succes on recharge le profile. ce qui va générer le xml correspondante.
            LoadProfile()
            ' ajout 10/10/2005
            If bIsNewProfile Then m_nNextProfileToLoad = m_MyProfile.Id
        Else
            ' sinon on récupère les erreurs
            m_nErrorId = -1
            m_strErrorDescription = "Unknown error"
            If Not IsNothing(m_MyProfile.LastException) Then m_strErrorDescription = m_MyProfile.LastException.Message
        End If
    End Sub

    ''' <summary>
    ''' Supprime un Profile
    ''' </summary>
    Private Sub DeleteProfile()
        If Not m_MyProfile.Delete() Then
            m_nErrorId = -1
            m_strErrorDescription = "Unknown error"
            If Not IsNothing(m_MyProfile.LastException) Then m_strErrorDescription = m_MyProfile.LastException.Message
        End If
    End Sub

End Class
