Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports SyvonixCommon

Imports SyvonixDAL
Imports SyvonixSurvey

''' <summary>
''' Prepares the editor page for one calculated response. Page_Load sets the header, reads the
''' survey id, location, question key and entry code, then calls LoadResponse to fill the fields the
''' page shows. The list of existing response captions comes from the question reloaded by key. The
''' caption and script being edited come from the copy of the question held in the web cache under
''' the location, the same copy AsynchCalculatedResponse updates. Without an entry code, or when the
''' cached response is not found, the caption is the translated txtNew text and the script stays
''' empty.
''' </summary>
Public Class BuildCalculatedResponse
    Inherits System.Web.UI.Page

#Region "Declaration"

    Protected m_MyTranslation As Translation = AppContext.GetTranslation()
    Protected m_nSurveyId As Integer = 0

    Protected m_strLocation As String = String.Empty
    Protected m_strQuestionKey As String = String.Empty
    Protected m_strEntryCode As String = String.Empty
    Protected m_strResponseCaption As String = String.Empty
    Protected m_strScript As String = String.Empty
    
    Protected m_strResponsesList As String = String.Empty
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()
#End Region

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        VBaselineVariable.Title = m_MyTranslation("frmCalculatedResponse")
        VBaselineVariable.IconSrc = "../../../styles/images/Icon32x/Calculator.png"

        ' CInt throws if sry is missing or non-numeric. The other three may be Nothing, which the
        ' String.Empty test in LoadResponse treats as empty.
        m_nSurveyId = CInt(Request.Params("sry"))
        m_strLocation = Request.Params("loc")
        m_strQuestionKey = Request.Params("q")
        m_strEntryCode = Request.Params("r")

        LoadResponse()
    End Sub

    Private Sub LoadResponse()
        Dim q As IQuestion
        q = QuestionFactory.GetQuestion
        q.Key = m_strQuestionKey
        q.Refresh()

        Dim r As IResponse
        For Each r In q.Responses
            ' Produces single-quoted, JavaScript-escaped captions separated by commas with no
            ' trailing comma, e.g. 'Yes','No'.
            If m_strResponsesList <> String.Empty Then m_strResponsesList &= ","
            m_strResponsesList &= "'" & HttpUtility.JavaScriptStringEncode(r.Caption) & "'"
        Next

        m_strResponseCaption = m_MyTranslation("txtNew")

        If m_strEntryCode <> String.Empty Then
            Dim cachedQuestions As IQuestionCollection = CType(WebCache.GetValue(m_strLocation), SyvonixSurvey.IQuestionCollection)
            Dim cachedQuestion As IQuestion = If(IsNothing(cachedQuestions), Nothing, cachedQuestions.GetFromUniqueIdentifier(m_strQuestionKey))

            r = If(IsNothing(cachedQuestion), Nothing, cachedQuestion.Responses.GetFromUniqueIdentifier(m_strEntryCode))
            If Not IsNothing(r) Then
                m_strResponseCaption = r.Caption
                m_strScript = r.Script
            End If
        End If

    End Sub

End Class
