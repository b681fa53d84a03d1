Imports SyvonixCommon
Imports SyvonixCommon.ChartEnumeration
Imports SyvonixChart
Imports SyvonixChart.eChartType

Public Class ChartTooltip
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected m_isVisible As Boolean = True
    Protected m_nDataType As Integer = 0
    Protected m_strHeader As String = String.Empty
    Protected m_strSeries As String = String.Empty
    Protected m_strAxis As String = String.Empty

    Private m_MyTemplate As SyvonixChart.IChartTemplate
    Dim AppSettings As AppSettings = AppSettings.GetInstance
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        m_MyTemplate = SyvonixChart.ChartTemplateFactory.GetChartTemplate(Request.Params("templateId"))
        If m_MyTemplate.TemplateType = eTemplateType.Tooltip Then m_MyTemplate = SyvonixChart.ChartTemplateFactory.GetChartTemplate(1)

    End Sub

    Private Sub LoadChartTooltip()

    End Sub

End Class
