Option Strict Off
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO

Public Class SelProfiles
    Inherits System.Web.UI.Page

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
    Private m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance

    ''' <summary>
    ''' Defaults for the first request; on a postback both are overwritten from ViewMode and
    ''' ProfileId.
    ''' </summary>
    Protected m_strViewMode As String = "1,2,3"
    Protected m_nLastProfileId As Integer = -1
    Protected m_strFileName As String = String.Empty
    Protected m_strContextualMenu As String = String.Empty
    Protected m_nSurveyId As Integer = 0
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Page.EnableViewState = False

        ' Only a positive SurveyId produces the profile XML; otherwise m_strFileName stays empty.
        m_nSurveyId = CInt(Request.Params("SurveyId"))

        If m_nSurveyId > 0 Then
            'Lit les tests de la vue
            Me.GetProfileList()
        End If

        ' ViewState is off, so these values are read straight from the posted request rather than
        ' restored from controls.
        If IsPostBack Then
            m_strViewMode = Request.Params("ViewMode")
            m_nLastProfileId = CInt(Request.Params("ProfileId"))
        End If

        'Initialise le menu contextuel
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        m_strContextualMenu &= "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"

        ' Runs after the MyContextMenu declaration above, which the generated menu attaches to.
        CreateMenuApplyTo()

    End Sub

    ''' <summary>
    ''' Writes the survey's profiles for the current user to a temp XML file, one item element per
    ''' profile: id, c for the name, al for ApplyTo and uid for CreatedBy, e.g. &lt;item id="7"
    ''' c="Brand" al="1" uid="3"/&gt;.
    ''' </summary>
    Private Sub GetProfileList()
        Dim tests As IEnumerator(Of Analysis.UserData.IProfileQuestions) = Analysis.UserData.ProfileQuestionsFactory.GetCollection(m_nSurveyId, SyvonixCommon.AppContext.GetUser).GetEnumerator

        Dim strResult As String = "<root>"
        While tests.MoveNext
            With tests.Current
                ' Only the name passes through HtmlEncode; the other attribute values are written
                ' as they are.
                strResult &= "<item id=""" & .Id & """ c=""" & mdUsefull.HtmlEncode(.Name) & """ al="""
                strResult &= .ApplyTo & """ uid=""" & .CreatedBy & """/>"
            End With
        End While
        strResult &= "</root>"

        Dim strTempFile As String = SyvonixCommon.AppContext.GetTempFile(".xml")

        ' The URL is computed before the file is written, and the file uses mdUsefull.getEncoding
        ' rather than the UTF-8 that SelFoldersIFrame uses.
        m_strFileName = "../../.." & SyvonixCommon.AppContext.GetPathAsUrl(strTempFile)

        Dim objFile As New System.IO.StreamWriter(strTempFile, False, mdUsefull.getEncoding)
        objFile.Write(strResult)
        objFile.Close()

    End Sub

    ''' <summary>
    ''' Builds the "apply to" menu from the Profiles right level: the company, group and user
    ''' entries are each added when the level reaches that entry's threshold, and a level below all
    ''' three gives a menu with no entries.
    ''' </summary>
    Private Sub CreateMenuApplyTo()
        Dim MyApplyToMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuApplyTo", "mnuApplyTo")
        MyApplyToMenu.MenuBarName = "MyContextMenu"

        Dim MyRight As SyvonixUsers.Right = SyvonixCommon.AppContext.GetRight

        If MyRight.Analyse.Item("Profiles").Level >= SyvonixUsers.eLevel.COMPANY_ADMIN Then

            MyApplyToMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuApplyToCompany", m_MyTranslation("mnuSaveLevelCompany")))
            MyApplyToMenu("mnuApplyToCompany").IconSrc = "../../../Styles/Images/Icon16x/Company.png"
            MyApplyToMenu("mnuApplyToCompany").Action = "applyToCompany"

        End If

        If MyRight.Analyse.Item("Profiles").Level >= SyvonixUsers.eLevel.GROUP_ADMIN Then

            MyApplyToMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuApplyToGroup", m_MyTranslation("mnuSaveLevelGroup")))
            MyApplyToMenu("mnuApplyToGroup").IconSrc = "../../../Styles/Images/Icon16x/Group.png"
            MyApplyToMenu("mnuApplyToGroup").Action = "applyToGroup"

        End If

        If MyRight.Analyse.Item("Profiles").Level >= SyvonixUsers.eLevel.USER Then

            MyApplyToMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuApplyToUser", m_MyTranslation("mnuSaveLevelUser")))
            MyApplyToMenu("mnuApplyToUser").IconSrc = "../../../Styles/Images/Icon16x/User.png"
            MyApplyToMenu("mnuApplyToUser").Action = "applyToUser"

        End If

        ' Appended after the MenuBar setup so that the generated script can attach to
        ' MyContextMenu.
        m_strContextualMenu &= MyApplyToMenu.GetJSMenu(False)

    End Sub

End Class
