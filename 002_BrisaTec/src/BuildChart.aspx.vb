''' <summary>
''' Builds the chart builder page: Page_Load fills the header control, reads the requested template
''' id and produces two strings for the markup. CreateContextualMenu appends the save-level menu
''' script to a prefix that Page_Load writes first. CreateChartTemplateList builds the option list
''' of the current user's templates, with the requested one selected. The save-level items offered,
''' and m_nRightForSave, follow the level of the user's "Chart" right.
''' </summary>
Public Class BuildChart
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    Private m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser()
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance
    Private m_nTemplateId As Integer = 0

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation

    Protected m_strChartOption As String = String.Empty
    ''' <summary>
    ''' Field initializers run in declaration order, so m_MyUser above is already set when this
    ''' reads its Id.
    ''' </summary>
    Protected m_nUserId As Integer = m_MyUser.Id
    ''' <summary>
    ''' Stays 0 when the user's "Chart" level is not positive; otherwise CreateContextualMenu stores
    ''' that level here.
    ''' </summary>
    Protected m_nRightForSave As Integer = 0
    Protected m_strContextualMenu As String = String.Empty

    Protected WithEvents VBaselineChart As VBaseline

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
        VBaselineChart.Title = m_MyTranslation("frmChartBuilder")
        VBaselineChart.Description = m_MyTranslation("lblChartBuilderDescription")
        VBaselineChart.IconSrc = "../../../styles/images/icon32x/graph.png"

        ' A missing parameter converts to 0 and, like any value below 1, falls back to template id
        ' 1.
        m_nTemplateId = CType(Request.Params("nChartTemplateId"), Integer)
        If m_nTemplateId < 1 Then
            m_nTemplateId = 1
        End If
        ' The menu script is built in order: prototype settings first, then the MenuBar variable,
        ' then the items CreateContextualMenu appends, so that call must come after these lines.
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        CreateContextualMenu()
        CreateChartTemplateList()
    End Sub


    ''' <summary>
    ''' Appends one option per template returned for the current user and marks selected the one
    ''' whose Id equals m_nTemplateId. Each option carries a saveLevel attribute (ApplyTo) and a
    ''' userId attribute (CreatedBy).
    ''' </summary>
    Private Sub CreateChartTemplateList()
        Dim oTemplate As SyvonixChart.IChartTemplate
        For Each oTemplate In SyvonixChart.ChartTemplateFactory.GetChartTemplateCollection(SyvonixCommon.AppContext.GetUser)
            Dim strTag As String = ""
            strTag &= " saveLevel=""" & oTemplate.ApplyTo & """"
            strTag &= " userId=""" & oTemplate.CreatedBy & """"
            m_strChartOption &= csFormatting.GetSelectOption(oTemplate.Id, oTemplate.Name, (m_nTemplateId = oTemplate.Id), strTag)
            oTemplate = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Create a drop down box with contextual menu to save or load the template
    ''' </summary>
    Private Sub CreateContextualMenu()
        ' Each deeper save level is tested inside the previous one, so items accumulate: a Chart
        ' level of 2 yields User and Group, and 3 adds Company. eRoot, checked only inside the
        ' above-2 branch, adds a separator and All.
        Dim oMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")
        oMenu.MenuBarName = "MyContextMenu"
        Dim oRight As SyvonixUsers.Right = SyvonixCommon.AppContext.GetRight
        If CType(oRight.Analyse("Chart").Level, Integer) > 0 Then
            m_nRightForSave = oRight.Analyse("Chart").Level
            oMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuUser", m_MyTranslation("mnuSaveLevelUser")))
            oMenu("mnuUser").IconSrc = "../../../styles/images/Icon16x/User.png"
            oMenu("mnuUser").Action = "setLevelUser"
            If CType(oRight.Analyse("Chart").Level, Integer) > 1 Then
                oMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuGroup", m_MyTranslation("mnuSaveLevelGroup")))
                oMenu("mnuGroup").IconSrc = "../../../styles/images/Icon16x/Group.png"
                oMenu("mnuGroup").Action = "setLevelGroup"
                If CType(oRight.Analyse("Chart").Level, Integer) > 2 Then
                    oMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuCompany", m_MyTranslation("mnuSaveLevelCompany")))
                    oMenu("mnuCompany").IconSrc = "../../../styles/images/Icon16x/Company.png"
                    oMenu("mnuCompany").Action = "setLevelCompany"
                    If oRight.Analyse("Chart").Level = SyvonixUsers.Right.eLevel.eRoot Then
                        oMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
                        oMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuAll", m_MyTranslation("mnuSaveLevelAll")))
                        oMenu("mnuAll").IconSrc = "../../../styles/images/Icon16x/SaveForAll.png"
                        oMenu("mnuAll").Action = "setLevelAll"
                    End If
                End If
            End If
        End If

        ' Appended even when no item was added, so the root menu script is part of the output in
        ' every case.
        m_strContextualMenu &= oMenu.GetJSMenu(False)
    End Sub
End Class
