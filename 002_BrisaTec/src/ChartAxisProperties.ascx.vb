''' <summary>Editor of a chart axis; its inputs carry the attribute names of the axis XML.</summary>
Public Class ChartAxisProperties
    Inherits System.Web.UI.UserControl

    Public Title As String = ""
    Public FontTitle As New SyvonixChart.ChartFont()
    Public FontValue As New SyvonixChart.ChartFont()
    Public TextPosition As Integer
    Public AxisLine As New SyvonixChart.ChartLine()
    Public MajorLine As New SyvonixChart.ChartLine()
    Public MinorLine As New SyvonixChart.ChartLine()
    Public isAutomaticScale As Boolean = True
    Public isGraduation As Boolean = True
    Public MinScale As Double
    Public MaxScale As Double
    Public MaxUnits As Integer
    Public MaxSubUnits As Integer
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
End Class
