Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class TabStyle
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_strContextualMenu As String
    ''' <summary>
    ''' Style 1 is preselected in the option list unless the request names another style through
    ''' nTabStyleId.
    ''' </summary>
    Protected m_nTabStyleId As Integer = 1
    Protected m_strTabStyleOption As String = String.Empty
    ''' <summary>
    ''' This stays NoAccess unless CreateContextualMenu finds a TabStyle right above NoAccess, in
    ''' which case it holds that level so the markup knows how widely a save may be shared.
    ''' </summary>
    Protected m_nRightForSave As Integer = SyvonixUsers.Right.eLevel.NoAccess
    ''' <summary>
    ''' VB runs field initializers in declaration order, so this user must be fetched before
    ''' m_nUserId reads its Id on the next line.
    ''' </summary>
    Dim m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser()
    Protected m_nUserId As Integer = m_MyUser.Id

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
        VBaselineFormatStyle.Title = m_MyTranslation.GetMyString("frmTabStyle")

        VBaselineFormatStyle.Description = m_MyTranslation.GetMyString("lblTabStyleDescription")
        VBaselineFormatStyle.IconSrc = "../../../Styles/Images/Icon32x/TabStyle.png"

        ' In VB a missing parameter (Nothing) compares equal to String.Empty, so an absent
        ' nTabStyleId keeps the default; a present but non-numeric value makes CType throw.
        If Request.Params("nTabStyleId") <> String.Empty Then
            m_nTabStyleId = CType(Request.Params("nTabStyleId"), Integer)
        End If

        ' Each style the factory returns for this user becomes one option, selected only when its
        ' Id equals m_nTabStyleId, for example nTabStyleId=3 marks the style with Id 3; the extra
        ' UserId and SaveLevelId attributes carry the creator and ApplyTo values for client-side
        ' script.
        For Each MyTabStyle As SyvonixStyleSheet.ITabStyle In SyvonixStyleSheet.TabStyleFactory.GetCollection(m_MyUser)
            m_strTabStyleOption &= csFormatting.GetSelectOption(CStr(MyTabStyle.Id), MyTabStyle.Name, MyTabStyle.Id = m_nTabStyleId, _
                                            String.Format(" UserId=""{0}"" SaveLevelId=""{1}"" ", MyTabStyle.CreatedBy, MyTabStyle.ApplyTo))
        Next

        ' This prefix sets the menu stylesheet, enables hover and creates the MyContextMenu bar,
        ' which the menu built in CreateContextualMenu targets through MenuBarName, so it has to
        ' be written before that menu's script is appended.
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"

        CreateContextualMenu()
    End Sub

    ''' <summary>
    ''' Menu items accumulate as the TabStyle right level passes each threshold, for example a level
    ''' above OwnerOnly but not above OwnerGroup yields the User and Group items only, while
    ''' FullAccess adds Company, a separator and All.
    ''' </summary>
    Private Sub CreateContextualMenu()
        Dim MyMenuItem As New csJsMenu(csJsMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")
        MyMenuItem.MenuBarName = "MyContextMenu"
        Dim MyRight As SyvonixUsers.Right = SyvonixCommon.AppContext.GetRight

        If MyRight.Analyse("TabStyle").Level > SyvonixUsers.Right.eLevel.NoAccess Then
            m_nRightForSave = MyRight.Analyse("TabStyle").Level
            MyMenuItem.Add(New csJsMenu(csJsMenu.eItemMenu.Item, "mnuUser", m_MyTranslation.GetMyString("mnuSaveLevelUser")))
            MyMenuItem.Item("mnuUser").IconSrc = "../../../styles/images/Icon16x/User.png"
            MyMenuItem.Item("mnuUser").Action = "SetLevelUser"
            If MyRight.Analyse("TabStyle").Level > SyvonixUsers.Right.eLevel.OwnerOnly Then
                MyMenuItem.Add(New csJsMenu(csJsMenu.eItemMenu.Item, "mnuGroup", m_MyTranslation.GetMyString("mnuSaveLevelGroup")))
                MyMenuItem.Item("mnuGroup").IconSrc = "../../../styles/images/Icon16x/Group.png"
                MyMenuItem.Item("mnuGroup").Action = "SetLevelGroup"
                If MyRight.Analyse("TabStyle").Level > SyvonixUsers.Right.eLevel.OwnerGroup Then
                    MyMenuItem.Add(New csJsMenu(csJsMenu.eItemMenu.Item, "mnuCompany", m_MyTranslation.GetMyString("mnuSaveLevelCompany")))
                    MyMenuItem.Item("mnuCompany").IconSrc = "../../../styles/images/Icon16x/Company.png"
                    MyMenuItem.Item("mnuCompany").Action = "SetLevelCompany"

                    If MyRight.Analyse("TabStyle").Level = SyvonixUsers.Right.eLevel.FullAccess Then
                        MyMenuItem.Add(New csJsMenu(csJsMenu.eItemMenu.Separator, "", ""))

                        MyMenuItem.Add(New csJsMenu(csJsMenu.eItemMenu.Item, "mnuAll", m_MyTranslation.GetMyString("mnuSaveLevelAll")))
                        MyMenuItem.Item("mnuAll").IconSrc = "../../../styles/images/Icon16x/SaveForAll.png"
                        MyMenuItem.Item("mnuAll").Action = "SetLevelAll"
                    End If
                End If
            End If
        End If
        ' The root menu is emitted even when the user has no TabStyle right, in which case it
        ' carries no items and m_nRightForSave stays NoAccess.
        m_strContextualMenu &= MyMenuItem.GetJSMenu(False)
    End Sub

End Class
