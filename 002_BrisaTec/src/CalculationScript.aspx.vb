Option Strict On
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class CalculationScript
    Inherits System.Web.UI.Page
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_strScript As String = String.Empty
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles MyBase.Load
        Dim currentCalculation As Analysis.XTab.ICalculation = CType(SyvonixCommon.WebCache.GetValue("Calculation"), Analysis.XTab.ICalculation)
        Dim isAsynch As Boolean = False

        If (Request.Params("asynch") <> String.Empty) Then
            isAsynch = CType(Request.Params("asynch"), Boolean)
        End If

        If (isAsynch) Then
            TreatAjaxCall(currentCalculation)
        Else
            m_strScript = HttpUtility.JavaScriptStringEncode(currentCalculation.Script.Replace(ControlChars.CrLf, vbLf))
        End If
    End Sub

    Private Sub TreatAjaxCall(ByVal Calculation As Analysis.XTab.ICalculation)
        Calculation.Script = Request.Params("s")

        SyvonixCommon.WebCache.SetValue("Calculation", Calculation)
        Response.Clear()
        Response.Write("<r>0</r>")
        Response.End()
    End Sub

End Class
