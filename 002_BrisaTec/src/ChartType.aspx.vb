Imports System.Web.UI
Imports SyvonixChart.eChartType
Imports SyvonixCommon

Public Class ChartType
    Inherits Page

    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected m_strXmlFlow As String = String.Empty
    Protected m_strImageFormatOptions As String = String.Empty

    Protected m_MyTemplate As SyvonixChart.IChartTemplate = Nothing
    Protected m_nTemplateType As SyvonixChart.eTemplateType = SyvonixChart.eTemplateType.Face

    Dim AppSettings As AppSettings = AppSettings.GetInstance
    Dim m_MyUser As SyvonixUsers.User = AppContext.GetUser
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance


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
        'Put user code to initialize the page here
        m_MyTemplate = CType(WebCache.GetValue("ChartTemplate"), SyvonixChart.IChartTemplate)
        If IsNothing(m_MyTemplate) OrElse IsNothing(m_MyTemplate.Definition) Then
            ' Remembers the Tooltip type before the fallback replaces the template, so the page
            ' still knows that the cached template was a tooltip. In every other case
            ' m_nTemplateType keeps its initial Face value.
            If Not IsNothing(m_MyTemplate) AndAlso m_MyTemplate.TemplateType = SyvonixChart.eTemplateType.Tooltip Then m_nTemplateType = SyvonixChart.eTemplateType.Tooltip
            m_MyTemplate = SyvonixChart.ChartTemplateFactory.GetDefaultTemplate
        End If

        LoadXmlChartType()
        ' PNG and JPEG are always offered. Each option is marked selected when it equals the
        ' template's ImageFormat.
        m_strImageFormatOptions = csFormatting.GetSelectOption(SyvonixChart.eImageFormat.PNG, "PNG", m_MyTemplate.ImageFormat = SyvonixChart.eImageFormat.PNG, "")
        m_strImageFormatOptions &= csFormatting.GetSelectOption(SyvonixChart.eImageFormat.JPEG, "JPEG", m_MyTemplate.ImageFormat = SyvonixChart.eImageFormat.JPEG, "")
        ' FLASH and SVG are added only when the SaveChart_EnableFLASH setting equals 1. With any
        ' other value they are not offered, even if the template uses one of them.
        If AppSettings.Item(AppSettings.eKey.SaveChart_EnableFLASH) = 1 Then
            m_strImageFormatOptions &= csFormatting.GetSelectOption(SyvonixChart.eImageFormat.FLASH, "FLASH", m_MyTemplate.ImageFormat = SyvonixChart.eImageFormat.FLASH, "")
            m_strImageFormatOptions &= csFormatting.GetSelectOption(SyvonixChart.eImageFormat.SVG, "SVG", m_MyTemplate.ImageFormat = SyvonixChart.eImageFormat.SVG, "")
        End If

    End Sub

    ''' <summary>
    ''' Lists the four offered chart types under &lt;ROOT&gt;. Each item uses the enum value as both
    ''' id and t, and the translated label as c. The order here is the order the client receives.
    ''' </summary>
    Private Sub LoadXmlChartType()
        m_strXmlFlow = "<ROOT>"
        m_strXmlFlow += "<item id=""" & ChartEnumeration.eChartTypeAdvanced.Column & """ c=""" & m_MyTranslation.Item("lblChartTypeColumn") & """ t=""" & ChartEnumeration.eChartTypeAdvanced.Column & """/>"
        m_strXmlFlow += "<item id=""" & ChartEnumeration.eChartTypeAdvanced.bar & """ c=""" & m_MyTranslation.Item("lblChartTypeBar") & """ t=""" & ChartEnumeration.eChartTypeAdvanced.bar & """/>"
        m_strXmlFlow += "<item id=""" & ChartEnumeration.eChartTypeAdvanced.line & """ c=""" & m_MyTranslation.Item("lblChartTypeLine") & """ t=""" & ChartEnumeration.eChartTypeAdvanced.line & """/>"
        m_strXmlFlow += "<item id=""" & ChartEnumeration.eChartTypeAdvanced.pie & """ c=""" & m_MyTranslation.Item("lblChartTypePie") & """ t=""" & ChartEnumeration.eChartTypeAdvanced.pie & """/>"
        m_strXmlFlow += "</ROOT>"

    End Sub

End Class
