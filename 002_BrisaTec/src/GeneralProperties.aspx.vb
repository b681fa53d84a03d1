Option Strict On
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class GeneralProperties
    Inherits System.Web.UI.Page
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    ''' <summary>
    ''' Each of these four fields holds "display:none" when the user's right hides that section, and
    ''' stays empty otherwise so the section shows.
    ''' </summary>
    Protected m_isShowRanking As String = String.Empty
    Protected m_isShowConditionalFormatting As String = String.Empty
    Protected m_isShowAdvancedOptions As String = String.Empty
    Protected m_isShowScript As String = String.Empty
    Protected m_strCalculationName As String = String.Empty
    Protected m_strCalculationKey As String = String.Empty
    Protected m_nCaculationCode As Integer = 0
    ''' <summary>
    ''' These fields hold " checked" or an empty string, written straight into the matching checkbox
    ''' tags by GetCheckBoxStatus.
    ''' </summary>
    Protected m_strIsCrossTab As String = String.Empty
    Protected m_strIsTotalRow As String = String.Empty
    Protected m_strIsTotalCol As String = String.Empty
    Protected m_strIsImplicit As String = String.Empty
    Protected m_strIsHidden As String = String.Empty
    ''' <summary>
    ''' "true"/"false" strings meant for page script, defaulting to false until Page_Load sets them.
    ''' </summary>
    Protected m_strIsRankingActivate As String = "false"
    Protected m_strHasConditional As String = "false"
    Protected m_strLSWU As String = String.Empty

    Private m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser
    Private m_MyRight As SyvonixUsers.Right = SyvonixCommon.AppContext.GetRight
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
        Dim calculationName As String
        Dim CNRight As SyvonixUsers.RightItem

        ' The rights under "CustomCalculations" decide which optional sections the page hides.
        CNRight = Me.m_MyRight.Analyse("CustomCalculations")

        If (Not CNRight("Ranking").Visible) Then
            Me.m_isShowRanking = "display:none"
        End If
        If (Not CNRight("ConditionalFormatting").Visible) Then
            Me.m_isShowConditionalFormatting = "display:none"
        End If
        If (Not CNRight("CalcAdvancedOptions").Visible) Then
            Me.m_isShowAdvancedOptions = "display:none"
        End If
        If (Not CNRight("CalcScript").Visible) Then
            Me.m_isShowScript = "display:none"
        End If

        ' Relies on a calculation already stored under "Calculation", for example by
        ' ConditionalFormatting when opened with "k".
        currentCalculation = CType(SyvonixCommon.WebCache.GetValue("Calculation"), Analysis.XTab.ICalculation)

        Me.m_strCalculationKey = currentCalculation.UniqueIdentifier

        ' An empty translation falls back to the raw calculation name, so the page never shows a
        ' blank name.
        calculationName = Me.m_MyTranslation(currentCalculation.Name)
        Me.m_strCalculationName = CStr(IIf(calculationName = String.Empty, currentCalculation.Name, calculationName))

        Me.m_strIsCrossTab = Me.GetCheckBoxStatus(currentCalculation.IsCrossTab)
        Me.m_strIsTotalRow = Me.GetCheckBoxStatus(currentCalculation.IsRow)
        Me.m_strIsTotalCol = Me.GetCheckBoxStatus(currentCalculation.IsColumn)
        Me.m_strIsImplicit = Me.GetCheckBoxStatus(currentCalculation.IsTotalImplicit)
        Me.m_strIsHidden = Me.GetCheckBoxStatus(currentCalculation.IsHidden)
        ' Both the key and, below, the code come from sub-calculation 0, whereas
        ' CalculationTotalIn picks the sub-calculation from its "t" parameter.
        Me.m_strLSWU = currentCalculation(0).Properties.ToKey()
        Me.m_strIsRankingActivate = CStr(IIf(currentCalculation.RankingOptions.IsActivate, "true", "false"))
        ' Only tells whether any condition exists. Zero conditions gives "false", and any count
        ' above zero gives "true".
        Me.m_strHasConditional = CStr(IIf(currentCalculation.ConditionalFormattings.Count = 0, "false", "true"))
        Me.m_nCaculationCode = currentCalculation(0).CalculationCode

        ' Loads the control for the calculation's own type, unlike CalculationTotalIn, which
        ' always passes Simple.
        Me.LSWUCtrl.LoadLSWUForCalculation(CurrentSurvey, currentCalculation.GetCalculationType, False, False)

    End Sub

    ''' <summary>
    ''' The leading space lets the result be appended directly after other attributes in an input
    ''' tag. For example, True gives " checked" and False adds nothing.
    ''' </summary>
    Private Function GetCheckBoxStatus(ByVal IsChecked As Boolean) As String
        Return CStr(IIf(IsChecked, " checked", String.Empty))
    End Function
End Class
