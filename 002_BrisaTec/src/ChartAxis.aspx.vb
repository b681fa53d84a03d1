''' <summary>
''' Shows the X and Y axis settings of the chart template being edited. Page_Load takes the template
''' from the web cache, or the default when none is cached or it lacks a Definition, and prepares
''' the menu script prefix. LoadAxis then copies each axis's title, line, scale and graduation
''' settings into its own user control.
''' </summary>
Public Class ChartAxis
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected ChartAxisPropertiesX As ChartAxisProperties
    Protected ChartAxisPropertiesY As ChartAxisProperties

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_strContextualMenu As String = String.Empty

    Protected m_MyTemplate As SyvonixChart.IChartTemplate = Nothing

    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance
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
        m_MyTemplate = CType(SyvonixCommon.WebCache.GetValue("ChartTemplate"), SyvonixChart.IChartTemplate)
        If IsNothing(m_MyTemplate) OrElse IsNothing(m_MyTemplate.Definition) Then
            m_MyTemplate = SyvonixChart.ChartTemplateFactory.GetDefaultTemplate
        End If
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        m_strContextualMenu &= "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        LoadAxis(SyvonixChart.eAxis.X)
        LoadAxis(SyvonixChart.eAxis.Y)
    End Sub

    ''' <summary>
    ''' Load the user control that represent an axis
    ''' </summary>
    Private Sub LoadAxis(ByVal Location As Integer)
        ' Only eAxis.X and eAxis.Y select a control, and Page_Load calls this for exactly those
        ' two values.
        Dim oChartAxisProperties As ChartAxisProperties = Nothing
        Select Case Location
            Case SyvonixChart.eAxis.X
                oChartAxisProperties = ChartAxisPropertiesX
            Case SyvonixChart.eAxis.Y
                oChartAxisProperties = ChartAxisPropertiesY
        End Select

        With oChartAxisProperties
            ' The location passed in picks both the control and the template axis, so X data goes
            ' to ChartAxisPropertiesX and Y data to ChartAxisPropertiesY.
            Dim oAxis As SyvonixChart.IChartAxis = m_MyTemplate.Definition.Axis(CType(Location, SyvonixChart.eAxis))
            .Title = oAxis.Title
            .FontTitle = oAxis.TitleFont
            ' The title alignment is taken from the title font rather than from the axis itself.
            .TextPosition = oAxis.TitleFont.Align
            .AxisLine = oAxis.Line

            ' MinScale and MaxScale are copied even when automatic scaling is on, so the control
            ' receives both values in every case.
            .isAutomaticScale = oAxis.IsAutoScale
            .MinScale = oAxis.ScaleMin
            .MaxScale = oAxis.ScaleMax
            .isGraduation = oAxis.IsGraduation
            .FontValue = oAxis.GraduationFont
            ' Units and sub-units each pair a maximum count with the line used to draw them.
            .MaxUnits = oAxis.MaxOfUnits
            .MajorLine = oAxis.UnitsLine
            .MaxSubUnits = oAxis.MaxOfSubUnits
            .MinorLine = oAxis.SubUnitsLine
        End With
    End Sub
End Class
