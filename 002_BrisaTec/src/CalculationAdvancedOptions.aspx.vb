Option Strict On
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class CalculationAdvancedOptions
    Inherits System.Web.UI.Page
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_strAdvancedOptions As String = String.Empty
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
            'Parsing data to define javascript data structure
            For Each key As Object In currentCalculation.AdvancedOptions.Keys
                If (Me.m_strAdvancedOptions <> String.Empty) Then
                    Me.m_strAdvancedOptions &= ","
                End If
                Me.m_strAdvancedOptions &= String.Format("""{0}""    : ""{1}""", HttpUtility.JavaScriptStringEncode(key.ToString), HttpUtility.JavaScriptStringEncode(currentCalculation.AdvancedOptions(key).ToString))
            Next
        End If
    End Sub

    Private Sub TreatAjaxCall(ByVal Calculation As Analysis.XTab.ICalculation)
        Dim aParamCalculation() As String
        Dim aDetailCalculation() As String
        Dim j As Integer
        Dim key As String

        'Flush all condition setup before setting the new ones
        Calculation.AdvancedOptions.Clear()

        'Parsing calculation properties parameter to add each advanced option
        aParamCalculation = Request.Params("p").Split(New Char() {"§"c})
        For j = 0 To aParamCalculation.Length - 1
            aDetailCalculation = aParamCalculation(j).Split(New Char() {"|"c})
            If (aDetailCalculation.Length = 2) Then
                key = aDetailCalculation(0)
                'The value doesn't need to be url encoded since user edit it himself
                If (Not Calculation.AdvancedOptions.ContainsKey(key)) Then
                    Calculation.AdvancedOptions.Add(key, aDetailCalculation(1))
                End If
            End If
        Next

        SyvonixCommon.WebCache.SetValue("Calculation", Calculation)
        Response.Clear()
        Response.Write("<r>0</r>")
        Response.End()
    End Sub

End Class
