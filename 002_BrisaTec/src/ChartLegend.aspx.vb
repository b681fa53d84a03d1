Imports SyvonixCommon

Public Class ChartLegend
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Semicolon-separated gradient names, made Protected so the page markup can read them.
    ''' </summary>
    Protected m_strPreGradientName As String = "White On Black;White On Red;White On Green;White On Blue;Red;Green;Blue;Sunset;Night Fall;Night Fall 2;Ocean 1;Ocean 2;Ocean 3;Ocean 4;Calm Water 1;Calm Water 2;Desert 1;Desert 2;Fire 1;Fire 2;Fog 1;Fog 2;Mahagony 1;Mahagony 2"
    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected m_nFontHeaderStyle As mdUsefull.eFontStyle = mdUsefull.eFontStyle.Standard
    Protected m_nFontFooterStyle As mdUsefull.eFontStyle = mdUsefull.eFontStyle.Standard
    Protected m_nFontDataStyle As mdUsefull.eFontStyle = mdUsefull.eFontStyle.Standard

    Protected m_MyTemplate As SyvonixChart.IChartTemplate = Nothing

    Dim AppSettings As AppSettings = AppSettings.GetInstance
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Backplane As ChartFillEffects
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        m_MyTemplate = CType(WebCache.GetValue("ChartTemplate"), SyvonixChart.IChartTemplate)
        ' Falls back to the default template when nothing is cached or the cached template has no
        ' Definition, because LoadLegend reads Definition without a check.
        If IsNothing(m_MyTemplate) OrElse IsNothing(m_MyTemplate.Definition) Then m_MyTemplate = SyvonixChart.ChartTemplateFactory.GetDefaultTemplate
        LoadLegend()
    End Sub

    ''' <summary>
    ''' Copies the legend's three font styles and its fill effect into the page fields and the
    ''' Backplane control, which the markup renders.
    ''' </summary>
    Private Sub LoadLegend()

        With m_MyTemplate.Definition

            m_nFontHeaderStyle = mdUsefull.GetFontStyle(.Legend.HeaderFont)
            m_nFontFooterStyle = mdUsefull.GetFontStyle(.Legend.FooterFont)
            ' DataFont and FillEffect are reached through IChartAnnotation, so Legend is cast to
            ' that interface.
            m_nFontDataStyle = mdUsefull.GetFontStyle(CType(.Legend, SyvonixChart.IChartAnnotation).DataFont)

            Dim oFillEffect As SyvonixChart.IChartFillEffect = CType(.Legend, SyvonixChart.IChartAnnotation).FillEffect
            With Backplane
                .FxType = oFillEffect.Type
                .ColorInHexa = oFillEffect.HexaColor
                .GradientStyle = oFillEffect.GradientStyle
                ' The control's gradient variant is one higher than the stored value; a stored 0
                ' becomes 1. ChartSeries.GetXml applies the same shift.
                .GradientVariant = oFillEffect.GradientVariant + 1
                .BeginColorInHexa = oFillEffect.HexaColorBegin
                .EndColorInHexa = oFillEffect.HexaColorEnd
                .PredefineGradient = oFillEffect.AdvancedGradientId
                .Border = oFillEffect.Border
                .Transparency = oFillEffect.Transparency
            End With
            oFillEffect = Nothing

        End With

    End Sub

End Class
