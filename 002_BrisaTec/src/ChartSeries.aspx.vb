Imports SyvonixCommon

Public Class ChartSeries
    Inherits System.Web.UI.Page

    Protected m_strXmlFlow As String = String.Empty
    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected m_strContextualMenu As String = String.Empty
    Protected m_strPreGradientName As String = "White On Black;White On Red;White On Green;White On Blue;Red;Green;Blue;Sunset;Night Fall;Night Fall 2;Ocean 1;Ocean 2;Ocean 3;Ocean 4;Calm Water 1;Calm Water 2;Desert 1;Desert 2;Fire 1;Fire 2;Fog 1;Fog 2;Mahagony 1;Mahagony 2"
    Protected m_MyTemplate As SyvonixChart.IChartTemplate = Nothing
    Dim m_MyUser As SyvonixUsers.User = AppContext.GetUser

    Dim AppSettings As AppSettings = AppSettings.GetInstance
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Series As ChartFillEffects
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The menu bar variable and the Menu prototype settings are written first, because the script
    ''' that CreateContextualMenu appends refers to MyContextMenu.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        m_strContextualMenu += "var MyContextMenu = new MenuBar;"
        m_strContextualMenu += "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu += "Menu.prototype.mouseHoverDisabled = false;"

        CreateContextualMenu()

        m_MyTemplate = CType(WebCache.GetValue("ChartTemplate"), SyvonixChart.IChartTemplate)
        ' The same fallback as in ChartLegend: a missing template or Definition is replaced by the
        ' default, so that LoadSeries can enumerate FillEffects.
        If IsNothing(m_MyTemplate) OrElse IsNothing(m_MyTemplate.Definition) Then m_MyTemplate = SyvonixChart.ChartTemplateFactory.GetDefaultTemplate
        LoadSeries()

    End Sub

    ''' <summary>
    ''' Wraps one item per fill effect in &lt;chartSeries&gt;. The index starts at 1 and goes up in
    ''' enumeration order; three fill effects give items with ids 1, 2 and 3.
    ''' </summary>
    Private Sub LoadSeries()

        m_strXmlFlow = "<chartSeries>"
        Dim eCurrent As IEnumerator(Of SyvonixChart.IChartFillEffect) = m_MyTemplate.Definition.FillEffects.GetEnumerator
        Dim nIndex As Integer = 1

        While eCurrent.MoveNext
            m_strXmlFlow += GetXml(nIndex, eCurrent.Current)
            nIndex += 1
        End While

        m_strXmlFlow += "</chartSeries>"


    End Sub

    ''' <summary>
    ''' Builds one item element for a fill effect. The index is used as both id and c, and t is
    ''' always 0. grV is GradientVariant + 1, so a stored 0 is written as "1". Values are joined
    ''' into the string without escaping.
    ''' </summary>
    Public Function GetXml(ByVal Index As Integer, ByVal Serie As SyvonixChart.IChartFillEffect) As String

        Dim sXml As String = "<item id=""" & Index
        sXml &= """ c=""" & Index
        sXml &= """ t=""0"""
        sXml &= " tp=""" & Serie.Type
        sXml &= """ cr=""" & Serie.HexaColor
        sXml &= """ grT=""" & Serie.GradientStyle
        sXml &= """ grV=""" & Serie.GradientVariant + 1
        sXml &= """ bCr=""" & Serie.HexaColorBegin
        sXml &= """ eCr=""" & Serie.HexaColorEnd
        sXml &= """ pGr=""" & Serie.AdvancedGradientId
        sXml &= """ brdst=""" & Serie.Border.LineType
        sXml &= """ brdcr=""" & Serie.Border.HexaColor
        sXml &= """ brdsz=""" & Serie.Border.Size
        sXml &= """ tranp=""" & Serie.Transparency
        sXml &= """/>"


        Return sXml

    End Function


    ''' <summary>
    ''' Builds the Insert and Remove context menu, with a separator between them, and appends its
    ''' script to m_strContextualMenu. The entries call the client functions insertSerie and
    ''' removeSerie.
    ''' </summary>
    Private Sub CreateContextualMenu()

        Dim oMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuSeries", "mnuSeries")

        oMenu.MenuBarName = "MyContextMenu"

        oMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuInsert", m_MyTranslation.Item("mnuInsert")))
        oMenu.Item("mnuInsert").Action = "insertSerie"
        oMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        oMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuRemove", m_MyTranslation.Item("mnuRemove")))
        oMenu.Item("mnuRemove").IconSrc = "../../../styles/images/Icon16x/Delete.png"
        oMenu.Item("mnuRemove").Action = "removeSerie"

        m_strContextualMenu += oMenu.GetJSMenu(False)
    End Sub
End Class
