''' <summary>Editor of a fill effect; its inputs carry the attribute names of the chart XML (tp, cr, grT, grV...).</summary>
Public Class ChartFillEffects
    Inherits System.Web.UI.UserControl

    Public FxType As Integer
    Public ColorInHexa As String = "FFFFFF"
    Public BeginColorInHexa As String = "FFFFFF"
    Public EndColorInHexa As String = "000000"
    Public GradientStyle As Integer
    Public GradientVariant As Integer = 1
    Public PredefineGradient As Integer
    Public Border As New SyvonixChart.ChartLine()
    Public Transparency As Integer
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
End Class
