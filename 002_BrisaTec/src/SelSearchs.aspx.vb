''' <summary>
''' Turns the survey's question classes into HTML option markup for a selection list. Page_Load
''' reads SurveyId from the request and then calls LoadQuestionClasses. That method asks the
''' BrisaTec Analyse control for the class list. It writes an option for all classes with value -1
''' into m_strQuestionClassOptions, followed by one option per class with its id as value and its
''' label as text.
''' </summary>
Public Class SelSearchs
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance
    ''' <summary>
    ''' Stays empty when SurveyId is missing or 0, when no Analyse control is returned, or when the
    ''' control reports no classes.
    ''' </summary>
    Protected m_strQuestionClassOptions As String = String.Empty


    Private m_nSurveyId As Integer = 0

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
        Page.EnableViewState = False
        'get survey
        If Request.Params("SurveyId") <> String.Empty Then m_nSurveyId = CInt(Request.Params("SurveyId"))
        LoadQuestionClasses()
    End Sub

    Private Sub LoadQuestionClasses()
        If m_nSurveyId <> 0 Then

            Dim CtrlAnalyse As BRISATECCTRLLib.Analyse = SyvonixCommon.AppContext.GetBrisaTecCtrl(m_nSurveyId)

            If Not IsNothing(CtrlAnalyse) Then
                Dim nCount As Object = Nothing
                Dim Labels As Object = Nothing
                Dim Ids As Object = Nothing

                ' The control fills the three ByRef Object arguments, so they are declared as
                ' Object and converted afterwards.
                CtrlAnalyse.GetQuestionClassList(nCount, Ids, Labels)

                Dim nReturn As Int32 = CInt(nCount)
                Dim arrayLabels() As Object = CType(Labels, Object())
                Dim arrayIds() As Object = CType(Ids, Object())

                'return if no class found
                If nReturn = 0 Then Return

                Dim i As Integer

                m_strQuestionClassOptions = csFormatting.GetSelectOption(CStr(-1), m_MyTranslation("optAllQuestionClasses"), False, "")

                ' Assumes both arrays hold at least nReturn entries; with a count of 3, indexes 0
                ' to 2 are read.
                For i = 0 To nReturn - 1
                    m_strQuestionClassOptions &= csFormatting.GetSelectOption(arrayIds(i).ToString(), arrayLabels(i).ToString(), False, "")
                Next
            End If
        End If
    End Sub
End Class
