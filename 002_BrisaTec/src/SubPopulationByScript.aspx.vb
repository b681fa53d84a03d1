#Region "Imports"

Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports SyvonixCommon
Imports SyvonixSurvey

#End Region

#Region "Page"
Public Class SubPopulationByScript
    Inherits Page

#Region "Web Form Designer Generated Code"

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    'REMARQUE : l'instruction suivante est requise par le Concepteur Web Form.
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance


    'NOTE: the following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Enum eAction
        None
        GUIToScript
    End Enum

    Protected WithEvents ScriptToolBar As ScriptToolBar
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim nAction As eAction = eAction.None
        If Request.Params("action") <> String.Empty Then
            nAction = CInt(Request.Params("action"))
        End If

        Select Case nAction
            Case eAction.None
            Case eAction.GUIToScript : TranslateGUIToScript()
        End Select
    End Sub

    Private Sub TranslateGUIToScript()
        Dim strScript As String
        Dim Subpop As ISubPopulation = CType(WebCache.GetValue("SubPopulation"), ISubPopulation)
        strScript = String.Empty
        If Not Subpop Is Nothing Then strScript = Subpop.GUIDefinition.ToScript

        Response.Clear()
        Response.Write("<r>" & Converter.HTMLEncode(strScript) & "</r>")
        Response.End()
    End Sub

End Class
#End Region
