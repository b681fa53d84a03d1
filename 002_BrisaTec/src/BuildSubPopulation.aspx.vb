#Region "Imports"

Imports SyvonixCommon
Imports SyvonixDAL
Imports SyvonixSurvey
Imports SyvonixStyleSheet
Imports SyvonixUsers
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

#End Region

#Region "Page"
''' <summary>
''' Page that lists the sub-populations of one survey and prepares the client script for a context
''' menu of save levels, limited by the user's rights on SubPopulation.
''' </summary>
Public Class BuildSubPopulation
    Inherits System.Web.UI.Page

#Region "Web Form Designer Generated Code"

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents VBaselineSubPop As VBaseline

    'REMARQUE : l'instruction suivante est requise par le Concepteur Web Form.
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    ''' <summary>
    ''' Collects the option elements built by CreateSubPopList, one per sub-population returned by
    ''' the factory.
    ''' </summary>
    Protected m_strSubPopOption As String = String.Empty
    Protected m_nSurveyId As Integer = 0
    Protected m_nUserId As Integer = AppContext.GetUserId
    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected m_strContextualMenu As String = String.Empty
    ''' <summary>
    ''' Stays 0 unless the user's SubPopulation right is above NoAccess; otherwise it holds that
    ''' right level, or OwnerOnly for a virtual user.
    ''' </summary>
    Protected m_nRightForSave As Integer = 0
    ''' <summary>
    ''' Filled from the user's LastSubPopulationMode when the list is built.
    ''' </summary>
    Protected m_nDefaultMode As Integer = 0

    Private m_MyUser As User = AppContext.GetUser
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance


    'NOTE: the following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        VBaselineSubPop.Title = m_MyTranslation("frmSubPopulation")
        VBaselineSubPop.Description = m_MyTranslation("lblSubPopFormDescription")
        VBaselineSubPop.IconSrc = "../../../styles/images/Icon32x/SubPopulation.png"

        ' SurveyId from the request selects which survey's sub-populations CreateSubPopList loads,
        ' so it must be read before that call.
        m_nSurveyId = CInt(Request.Params("SurveyId"))

        ' The script first sets the menu stylesheet and declares MyContextMenu, because the code
        ' appended by CreateContextualMenu uses that variable name as its MenuBarName; keep this
        ' order.
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu += "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu += "var MyContextMenu = new MenuBar;"
        CreateContextualMenu()

        CreateSubPopList()
    End Sub

    Private Sub CreateSubPopList()
        m_nDefaultMode = m_MyUser.LastSubPopulationMode
        Dim listSubPop As IBasicList(Of ISubPopulation)
        listSubPop = SubPopulationFactory.GetCollection(m_nSurveyId, m_MyUser, True)

        For Each subpop As ISubPopulation In listSubPop
            ' Type, ApplyTo and CreatedBy go out as extra attributes on each option so client
            ' script can read them; only the name is HTML-encoded, and the attribute values are
            ' inserted as they are.
            Dim strAttributes As String = "SubPopMode=""" & subpop.Type & """ SaveLevelId=""" & subpop.ApplyTo & """ UserId=""" & subpop.CreatedBy & """"
            m_strSubPopOption += csFormatting.GetSelectOption(subpop.Id, HttpUtility.HtmlEncode(subpop.Name), False, strAttributes)
        Next
    End Sub

    Private Sub CreateContextualMenu()
        Dim contextMenuLevel As csJSMenu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")
        contextMenuLevel.MenuBarName = "MyContextMenu"

        Dim myRight As Right = AppContext.GetRight
        ' Rights are compared as ordered levels, and each deeper level adds one more menu entry:
        ' the user entry comes from above NoAccess, group from above OwnerOnly, company from above
        ' OwnerGroup, and the separator and "all" entry only from FullAccess. For example,
        ' OwnerGroup gives the user and group entries, which call setLevel(1) and setLevel(2).
        If myRight.Analyse.Item("SubPopulation").Level > Right.eLevel.NoAccess Then
            m_nRightForSave = myRight.Analyse.Item("SubPopulation").Level
            ' A virtual user with any save right has it set to OwnerOnly, so only the user-level
            ' entry is offered.
            If m_MyUser.IsVirtual And m_nRightForSave Then
                m_nRightForSave = Right.eLevel.OwnerOnly
            End If
            contextMenuLevel.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuUser", m_MyTranslation("mnuSaveLevelUser")))
            contextMenuLevel.Item("mnuUser").IconSrc = "../../../styles/images/Icon16x/User.png"
            contextMenuLevel.Item("mnuUser").Action = "function(){setLevel(1);}"
            If m_nRightForSave > Right.eLevel.OwnerOnly Then
                contextMenuLevel.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuGroup", m_MyTranslation("mnuSaveLevelGroup")))
                contextMenuLevel.Item("mnuGroup").IconSrc = "../../../styles/images/Icon16x/Group.png"
                contextMenuLevel.Item("mnuGroup").Action = "function(){setLevel(2);}"
                If m_nRightForSave > Right.eLevel.OwnerGroup Then
                    contextMenuLevel.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuCompany", m_MyTranslation("mnuSaveLevelCompany")))
                    contextMenuLevel.Item("mnuCompany").IconSrc = "../../../styles/images/Icon16x/Company.png"
                    contextMenuLevel.Item("mnuCompany").Action = "function(){setLevel(3);}"
                    If m_nRightForSave = Right.eLevel.FullAccess Then
                        contextMenuLevel.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
                        contextMenuLevel.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuAll", m_MyTranslation("mnuSaveLevelAll")))
                        contextMenuLevel.Item("mnuAll").IconSrc = "../../../styles/images/Icon16x/SaveForAll.png"
                        contextMenuLevel.Item("mnuAll").Action = "function(){setLevel(4);}"
                    End If
                End If
            End If
        End If
        ' Adds the generated menu definition after the setup lines above to form the full script.
        m_strContextualMenu += contextMenuLevel.GetJSMenu
    End Sub
End Class
#End Region
