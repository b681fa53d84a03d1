Imports BrisaTec.Analysis.XTab
Public Class RankingOptions
    Inherits System.Web.UI.Page

#Region "Private declaration"

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_strIsActivate As String = String.Empty
    Protected m_strOrientationH As String = String.Empty
    Protected m_strOrientationV As String = String.Empty
    Protected m_strIsAscending As String = String.Empty
    Protected m_nDigits As Integer = -1
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance
#End Region
#Region "Initialisation"
    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Cet appel de méthode est requis par le Concepteur Web Form.
        'Ne le modifiez pas à l'aide de l'éditeur de code.
        InitializeComponent()
    End Sub

#End Region
#Region "Page_Load"
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim MyCalculation As Analysis.XTab.ICalculation = CType(SyvonixCommon.WebCache.GetValue("Calculation"), Analysis.XTab.ICalculation)
        Dim bAsynch As Boolean = False
        If Request.Params("asynch") <> String.Empty Then
            bAsynch = CBool(Request.Params("asynch"))
        End If
        If bAsynch Then
            'AJAX call
            TreatAjaxCall(MyCalculation)
        Else
            'Php or first call
            m_strIsActivate = GetCheckBoxStatus(MyCalculation.RankingOptions.IsActivate)
            m_strOrientationH = GetCheckBoxStatus(MyCalculation.RankingOptions.Orientation = Analysis.XTab.eRankingOrientation.horizontal)
            m_strOrientationV = GetCheckBoxStatus(MyCalculation.RankingOptions.Orientation = Analysis.XTab.eRankingOrientation.vertical)
            m_strIsAscending = GetCheckBoxStatus(MyCalculation.RankingOptions.IsAscending)
            m_nDigits = MyCalculation.RankingOptions.SignificantDigit

        End If
    End Sub

    Private Function GetCheckBoxStatus(ByVal IsChecked As Boolean) As String
        Return CStr(IIf(IsChecked, " checked", String.Empty))
    End Function

#End Region

#Region "Ajax call"
    Private Sub TreatAjaxCall(ByVal Calculation As Analysis.XTab.ICalculation)
        'Save the option
        Calculation.RankingOptions.IsActivate = CBool(Request.Params("a"))
        Calculation.RankingOptions.Orientation = CType(CInt(Request.Params("o")), Analysis.XTab.eRankingOrientation)
        Calculation.RankingOptions.IsAscending = CBool(Request.Params("as"))
        Calculation.RankingOptions.SignificantDigit = CInt(Request.Params("d"))
        SyvonixCommon.WebCache.SetValue("Calculation", Calculation)
        Response.Clear()
        Response.Write("<r>0</r>")
        Response.End()
    End Sub
#End Region
End Class
