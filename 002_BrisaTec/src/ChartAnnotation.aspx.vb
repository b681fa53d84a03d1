''' <summary>
''' Shows the annotation settings of the chart template being edited. Page_Load takes the template
''' from the web cache, falling back to the default template when none is cached or it has no
''' Definition. LoadAnnotation then copies the annotation's data font style and fill effect into the
''' Annotation control.
''' </summary>
Public Class ChartAnnotation
    Inherits System.Web.UI.Page
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected WithEvents Annotation As ChartFillEffects
    ''' <summary>
    ''' Semicolon-separated list of 24 gradient names; it is protected, so the page markup can reach
    ''' it.
    ''' </summary>
    Protected m_strPreGradientName As String = "White On Black;White On Red;White On Green;White On Blue;Red;Green;Blue;Sunset;Night Fall;Night Fall 2;Ocean 1;Ocean 2;Ocean 3;Ocean 4;Calm Water 1;Calm Water 2;Desert 1;Desert 2;Fire 1;Fire 2;Fog 1;Fog 2;Mahagony 1;Mahagony 2"

    ''' <summary>
    ''' Standard until LoadAnnotation derives it from the annotation's data font.
    ''' </summary>
    Protected m_nFontDataStyle As mdUsefull.eFontStyle = mdUsefull.eFontStyle.Standard

    Protected m_MyTemplate As SyvonixChart.IChartTemplate
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance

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
        ' The Definition test matters because LoadAnnotation reads Definition.Annotation without
        ' checking it.
        If IsNothing(m_MyTemplate) OrElse IsNothing(m_MyTemplate.Definition) Then
            m_MyTemplate = SyvonixChart.ChartTemplateFactory.GetDefaultTemplate
        End If
        LoadAnnotation()
    End Sub

    ''' <summary>
    ''' Load the annotation component of the chart template
    ''' </summary>
    Private Sub LoadAnnotation()
        m_nFontDataStyle = mdUsefull.GetFontStyle(m_MyTemplate.Definition.Annotation.DataFont)

        With m_MyTemplate.Definition.Annotation.FillEffect
            Annotation.FxType = .Type
            Annotation.ColorInHexa = .HexaColor
            Annotation.GradientStyle = .GradientStyle
            ' The stored variant is one lower than the value the control takes: a stored 0 is
            ' shown as 1.
            Annotation.GradientVariant = .GradientVariant + 1
            Annotation.BeginColorInHexa = .HexaColorBegin
            Annotation.EndColorInHexa = .HexaColorEnd
            Annotation.PredefineGradient = .AdvancedGradientId
            Annotation.Border = .Border
            Annotation.Transparency = .Transparency
        End With
    End Sub
End Class
