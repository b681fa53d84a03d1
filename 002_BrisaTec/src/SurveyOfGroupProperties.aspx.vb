Option Strict On
Option Explicit On 
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports SyvonixCommon
Imports SyvonixDAL
Imports SyvonixExchange
Imports SyvonixProcess
Imports SyvonixSurvey
Imports SyvonixScripting
Imports SyvonixUsers

''' <summary>
''' Builds the survey-settings page for one group or one respondent. Page_Load first builds the
''' contextual-menu script and header, then reads aTo, iId and sryId. The aTo value decides whether
''' settings are fetched for the group with id iId or for the user with that id, whose group is
''' loaded as well. The chosen settings go into the settings control, and their default weighting id
''' and allowed wave ids are copied into fields. For a respondent in a hierarchy-file survey, the
''' survey is also opened in the application context and the user's level script is fetched and
''' flagged visible.
''' </summary>
Public Class SurveyOfGroupProperties
    Inherits System.Web.UI.Page

#Region "Declaration"

    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected m_strContextualMenu As String = String.Empty
    Protected m_strSurveyName As String = String.Empty
    ''' <summary>
    ''' Stays -1 only until Page_Load copies the settings' weighting id.
    ''' </summary>
    Protected m_nDefaultWeighting As Integer = -1
    Protected m_strAllowedWaves As String = String.Empty
    ''' <summary>
    ''' Text "true" or "false", which becomes "true" only for a respondent of a hierarchy-file
    ''' survey.
    ''' </summary>
    Protected m_strIsHiearchySriptVisible As String = "false"
    Protected m_strHierarchyScript As String = String.Empty

    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()

    Protected m_nSurveyId As Integer = 0
    Private m_nApplyTo As IFrameSurveySettings.eApplyTo = IFrameSurveySettings.eApplyTo.Group 'Respondent or Group
    Protected m_nItemId As Integer = 0

    ''' <summary>
    ''' m_MyGroup is set on both paths (the group itself, or the respondent's group); m_MyUser is
    ''' set only for a respondent.
    ''' </summary>
    Private m_MyGroup As Group = Nothing
    Private m_MyUser As User = Nothing

#End Region

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents MyBaseline As VBaseline

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CreateContextualMenu()

        MyBaseline.Title = m_MyTranslation("frmSurveyOfGroupSettings")
        MyBaseline.Description = m_MyTranslation("lblSurveyOfGroupSettingsDescription")
        MyBaseline.IconSrc = "../../../Styles/Images/Icon32x/Settings.png"


        ' aTo may come from the form or the query string, while iId and sryId are read from the
        ' query string only. Any aTo other than Group takes the respondent path.
        m_nApplyTo = CType(Request.Params("aTo"), IFrameSurveySettings.eApplyTo)
        m_nItemId = CType(Request.QueryString("iId"), Integer)

        m_nSurveyId = CInt(Request.QueryString("sryId"))
        Dim mySurvey As ISurvey = SurveyFactory.GetSurvey(m_nSurveyId)
        m_strSurveyName = mySurvey.Name

        Dim mySurveySettings As ISurveySettings = Nothing

        If m_nApplyTo = IFrameSurveySettings.eApplyTo.Group Then
            m_MyGroup = New Group(m_nItemId)

            mySurveySettings = SurveySettingsFactory.GetByGroup(m_nSurveyId, m_MyGroup)

            SurveySettingsCtrl.LoadLSWUForSurveySettings(mySurvey, mySurveySettings, m_MyGroup)
        Else 'Respondent
            m_MyUser = New User(m_nItemId)
            m_MyGroup = New Group(m_MyUser.GroupId)

            mySurveySettings = SurveySettingsFactory.GetByUser(m_nSurveyId, m_MyUser)

            SurveySettingsCtrl.LoadLSWUForSurveySettings(mySurvey, mySurveySettings, m_MyUser)

            If mySurvey.IsHierarchyFile Then
                ' Runs before GetLevelScript, which receives only the user id and no survey id.
                AppContext.OpenSurvey(mySurvey.Id)
                m_strIsHiearchySriptVisible = "true"

                m_strHierarchyScript = HierarchicalLevelFactory.GetLevelScript(m_MyUser.Id)
            End If
        End If

        ' Both factory calls must return settings, because a Nothing here throws on this property
        ' read.
        m_nDefaultWeighting = mySurveySettings.WeightingId
        m_strAllowedWaves = mySurveySettings.AllowedWaveIds
    End Sub

    ''' <summary>
    ''' Builds JavaScript text in m_strContextualMenu: prototype settings and a MenuBar variable
    ''' named MyContextMenu first, then the weighting and waves menus in that order, each tied to
    ''' that bar through MenuBarName.
    ''' </summary>
    Private Sub CreateContextualMenu()
        Dim MyMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuTab", "mnuTab")

        MyMenu.MenuBarName = "MyContextMenu"
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"

        'WEIGHTING MODEL MENU
        MyMenu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuWeighting", "mnuWeighting")
        MyMenu.MenuBarName = "MyContextMenu"
        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuWeightByDefault", m_MyTranslation("mnuSetAsDefault")))
        ' Item looks an entry up by the id given to its constructor, so the two strings must match
        ' for the Action to be set.
        MyMenu.Item("mnuWeightByDefault").Action = "setWeightingByDefault"
        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuWeightCheckAll", m_MyTranslation("mnuCheckedAll")))
        MyMenu.Item("mnuWeightCheckAll").Action = "checkAllWeight"

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuWeightUnCheckAll", m_MyTranslation("mnuUncheckedAll")))
        MyMenu.Item("mnuWeightUnCheckAll").Action = "unCheckAllWeight"

        ' Appended after the MenuBar declaration, so MyContextMenu is already defined when this
        ' menu's script refers to it.
        m_strContextualMenu &= MyMenu.GetJSMenu(False)

        'WAVES MENU
        MyMenu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuWaves", "mnuWaves")
        MyMenu.MenuBarName = "MyContextMenu"
        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSelectAll", m_MyTranslation("mnuSelectAll")))
        MyMenu.Item("mnuSelectAll").Action = "selectAllWaves"

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuMakeVisible", m_MyTranslation("mnuMakeWavesVisible")))
        MyMenu.Item("mnuMakeVisible").Action = "displayWaves"

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuMakeInvisible", m_MyTranslation("mnuMakeWavesInVisible")))
        MyMenu.Item("mnuMakeInvisible").Action = "hideWaves"

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuWavesCheckAll", m_MyTranslation("mnuCheckedAll")))
        MyMenu.Item("mnuWavesCheckAll").Action = "checkAllWaves"

        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuWavesUnCheckAll", m_MyTranslation("mnuUncheckedAll")))
        MyMenu.Item("mnuWavesUnCheckAll").Action = "unCheckAllWaves"

        ' The waves menu follows the same pattern. Its two separators divide selection,
        ' visibility, and check-all items.
        m_strContextualMenu &= MyMenu.GetJSMenu(False)

    End Sub
End Class
