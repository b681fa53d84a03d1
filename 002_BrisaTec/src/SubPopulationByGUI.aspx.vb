#Region "Imports"

Imports SyvonixCommon
Imports SyvonixSurvey
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

#End Region

#Region "Page"
Public Class SubPopulationByGui
    Inherits System.Web.UI.Page

#Region "Web Form Designer Generated Code"

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    'REMARQUE : l'instruction suivante est requise par le Concepteur Web Form.
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected m_nSubPopulationId As Integer = 0
    Protected m_strDescription As String = String.Empty
    Protected m_nLogic12 As Integer = 1
    Protected m_nLogic14 As Integer = 1
    Protected m_nlogic34 As Integer = 1
    Protected m_arrCondition(4) As String
    Protected m_strScript As String = String.Empty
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
        LoadSubPopulation
        ChangeLogic
    End Enum

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim nAction As eAction = eAction.LoadSubPopulation
        If Request.Params("action") <> String.Empty Then
            nAction = CInt(Request.Params("action"))
        End If

        Select Case nAction
            Case eAction.LoadSubPopulation
                LoadSubPopulation()
            Case eAction.ChangeLogic
                SaveLogic()
        End Select
    End Sub

    Private Sub LoadSubPopulation()
        m_nSubPopulationId = CInt(Request.Params("SubPopId"))
        Dim nSurveyId As Integer = CInt(Request.Params("sry"))
        If m_nSubPopulationId = 0 Then
            Dim Subpop As ISubPopulation = SubPopulationFactory.GetSubPopulation
            Subpop.SurveyId = nSurveyId
            WebCache.SetValue("SubPopulation", Subpop)
        Else
            Dim Subpop As ISubPopulation = SubPopulationFactory.GetSubPopulation(m_nSubPopulationId, False)
            WebCache.SetValue("SubPopulation", Subpop)
            m_strDescription = Subpop.Description
            m_strScript = HttpUtility.JavaScriptStringEncode(Subpop.Script)
            If Subpop.Type = 0 Then
                m_nLogic12 = Subpop.GUIDefinition.Logic12
                m_nLogic14 = Subpop.GUIDefinition.Logic14
                m_nlogic34 = Subpop.GUIDefinition.Logic34
                For nConditionIdx As Integer = 0 To 3
                    m_arrCondition(nConditionIdx) = Subpop.GUIDefinition(nConditionIdx).ToString
                Next
            End If
        End If
    End Sub

    Private Sub SaveLogic()
        Response.Clear()
        Dim nLogic12 As Integer = CInt(Request.Params("logic12"))
        Dim nLogic14 As Integer = CInt(Request.Params("logic14"))
        Dim nLogic34 As Integer = CInt(Request.Params("logic34"))
        Dim Subpop As ISubPopulation = CType(WebCache.GetValue("SubPopulation"), ISubPopulation)
        If Not IsNothing(Subpop) Then
            Subpop.GUIDefinition.Logic12 = nLogic12
            Subpop.GUIDefinition.Logic14 = nLogic14
            Subpop.GUIDefinition.Logic34 = nLogic34
            WebCache.SetValue("SubPopulation", Subpop)
        End If
    End Sub

End Class
#End Region
