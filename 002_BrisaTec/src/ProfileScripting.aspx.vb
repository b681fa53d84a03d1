Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SyvonixUsers
Imports SyvonixSurvey
Imports SyvonixDAL

Public Class ProfileScripting
    Inherits System.Web.UI.Page


    Dim m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser
    ''' <summary>
    ''' This holds the UTC time at page construction as text, so its value differs on each request.
    ''' </summary>
    Protected m_strDummyParam As String = DateTime.Now.ToUniversalTime.ToString
    Protected m_nSurveyId As Integer = 0 'The current survey id (used to limit the loop levels)
    Protected m_nUserId As Integer = m_MyUser.Id
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_strContextualMenu As String
    ''' <summary>
    ''' This stays NoAccess unless the CalculatedQuestion right is above NoAccess, in which case
    ''' CreateContextualMenu stores that level for the markup.
    ''' </summary>
    Protected m_nRightForSave As Integer = SyvonixUsers.Right.eLevel.NoAccess
    Protected m_nVariableId As Integer = 0
    Protected m_strLevel As String = String.Empty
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
        m_nVariableId = CInt(Request.Params("VarId"))
        VBaselineVariable.Title = m_MyTranslation.GetMyString("frmCalculatedQuestion")
        VBaselineVariable.IconSrc = "../../../styles/images/Icon32x/Calculator.png"
        ' m_nSurveyId has to be set before LoadLevel, because LoadLevel passes it to the loop
        ' level factory.
        m_nSurveyId = CInt(Request.Params("SurveyId"))
        LoadLevel()
        ' This prefix sets the menu stylesheet, enables hover and creates the MyContextMenu bar,
        ' which the menu from CreateContextualMenu binds to by name, so it must precede the
        ' appended menu script.
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        CreateContextualMenu()
    End Sub

    ''' <summary>
    ''' The lg parameter and the survey id choose which loop levels the factory returns; each level
    ''' becomes an unselected option with its Id as value and its Caption as text.
    ''' </summary>
    Private Sub LoadLevel()
        Dim nLevelId As Integer = CInt(request.Params("lg"))
        For Each MyLoopLevel As ILoopLevel In LoopLevelFactory.GetCollection(m_nSurveyId, nLevelId)
            m_strLevel &= csFormatting.GetSelectOption(CStr(MyLoopLevel.Id), MyLoopLevel.Caption, False, "")
        Next
    End Sub

#Region "Contextual Menu"

    ''' <summary>
    ''' Save-level items are added as the CalculatedQuestion right passes each threshold, for
    ''' example a level above OwnerGroup but below FullAccess gives User, Group and Company, and
    ''' only FullAccess adds the separator and All.
    ''' </summary>
    Private Sub CreateContextualMenu()
        Dim MyMenuItem As New csJsMenu(csJsMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")
        MyMenuItem.MenuBarName = "MyContextMenu"
        Dim MyRight As SyvonixUsers.Right = SyvonixCommon.AppContext.GetRight

        If MyRight.Analyse("CalculatedQuestion").Level > SyvonixUsers.Right.eLevel.NoAccess Then
            ' The same right is analysed again at each threshold; the level stored here is what
            ' the markup uses to limit save choices.
            m_nRightForSave = MyRight.Analyse("CalculatedQuestion").Level
            MyMenuItem.Add(New csJsMenu(csJsMenu.eItemMenu.Item, "mnuUser", m_MyTranslation.GetMyString("mnuSaveLevelUser")))
            MyMenuItem.Item("mnuUser").IconSrc = "../../../styles/images/Icon16x/User.png"
            MyMenuItem.Item("mnuUser").Action = "SetLevelUser"
            If MyRight.Analyse("CalculatedQuestion").Level > SyvonixUsers.Right.eLevel.OwnerOnly Then
                MyMenuItem.Add(New csJsMenu(csJsMenu.eItemMenu.Item, "mnuGroup", m_MyTranslation.GetMyString("mnuSaveLevelGroup")))
                MyMenuItem.Item("mnuGroup").IconSrc = "../../../styles/images/Icon16x/Group.png"
                MyMenuItem.Item("mnuGroup").Action = "SetLevelGroup"
                If MyRight.Analyse("CalculatedQuestion").Level > SyvonixUsers.Right.eLevel.OwnerGroup Then
                    MyMenuItem.Add(New csJsMenu(csJsMenu.eItemMenu.Item, "mnuCompany", m_MyTranslation.GetMyString("mnuSaveLevelCompany")))
                    MyMenuItem.Item("mnuCompany").IconSrc = "../../../styles/images/Icon16x/Company.png"
                    MyMenuItem.Item("mnuCompany").Action = "SetLevelCompany"

                    If MyRight.Analyse("CalculatedQuestion").Level = SyvonixUsers.Right.eLevel.FullAccess Then
                        MyMenuItem.Add(New csJsMenu(csJsMenu.eItemMenu.Separator, "", ""))

                        MyMenuItem.Add(New csJsMenu(csJsMenu.eItemMenu.Item, "mnuAll", m_MyTranslation.GetMyString("mnuSaveLevelAll")))
                        MyMenuItem.Item("mnuAll").IconSrc = "../../../styles/images/Icon16x/SaveForAll.png"
                        MyMenuItem.Item("mnuAll").Action = "SetLevelAll"
                    End If
                End If
            End If
        End If
        ' The menu script is always appended, even with no items when the user has no
        ' CalculatedQuestion right.
        m_strContextualMenu &= MyMenuItem.GetJSMenu(False)
    End Sub

#End Region
End Class
