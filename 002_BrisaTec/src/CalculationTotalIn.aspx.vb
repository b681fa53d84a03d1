Option Strict On
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class CalculationTotalIn
    Inherits System.Web.UI.Page
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    ''' <summary>
    ''' Holds the sub-calculation index. Page_Load overwrites this default with the value of the "t"
    ''' request parameter.
    ''' </summary>
    Protected m_nTotalInType As Integer = Analysis.XTab.eSubCalculationIndex.TotalIn
    Protected m_nCalculationCode As Integer = 0
    Protected m_strLSWU As String = String.Empty
    Protected m_strIsImplicit As String = "true"
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles MyBase.Load
        Dim CurrentSurvey As SyvonixSurvey.ISurvey = SyvonixCommon.AppContext.GetSurvey()
        Dim currentCalculation As Analysis.XTab.ICalculation

        ' The "t" parameter picks which sub-calculation of the cached calculation this page shows.
        ' Because it is converted to the enum, it must be a numeric string.
        Me.m_nTotalInType = CType(Request.Params("t"), Analysis.XTab.eSubCalculationIndex)
        ' Reads the calculation that the other pages keep in WebCache under the key "Calculation".
        ' For example, ConditionalFormatting stores it there when opened with "k".
        currentCalculation = CType(SyvonixCommon.WebCache.GetValue("Calculation"), Analysis.XTab.ICalculation)
        ' Both this lookup and the next one index the calculation by the same "t" value, so the
        ' code and the key always describe one sub-calculation.
        Me.m_nCalculationCode = currentCalculation(CType(Me.m_nTotalInType, Analysis.XTab.eSubCalculationIndex)).CalculationCode
        Me.m_strLSWU = currentCalculation(CType(Me.m_nTotalInType, Analysis.XTab.eSubCalculationIndex)).Properties.ToKey()
        ' Lower-case "true"/"false" so the value can be written into page script as a literal.
        Me.m_strIsImplicit = CStr(IIf(currentCalculation.IsTotalImplicit, "true", "false"))

        ' Always loads the control for the Simple calculation type, whereas GeneralProperties
        ' passes the calculation's own type.
        Me.LSWUCtrl.LoadLSWUForCalculation(CurrentSurvey, Analysis.XTab.eCalculationType.Simple, True, True)
    End Sub

End Class
