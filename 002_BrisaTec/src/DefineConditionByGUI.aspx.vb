#Region "Imports"

Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports SyvonixCommon
Imports SyvonixSurvey

#End Region

#Region "Page"
''' <summary>
''' Page that edits one condition of the cached sub-population's GUI definition: a normal request
''' loads the condition into fields for client script, and an asynch request saves it and answers
''' with a small XML fragment.
''' </summary>
Public Class DefineConditionByGui
    Inherits Page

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

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents VBaselineCondition As VBaseline
    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected m_strQuestionKey As String = String.Empty
    Protected m_strQuestionCaption As String = String.Empty
    Protected m_nQuestionType As Integer = 0
    ''' <summary>
    ''' Held as the lowercase text "true" or "false" so it can be placed directly as a script
    ''' literal.
    ''' </summary>
    Protected m_isCloseQuestion As String = "false"
    Protected m_nConditionType As Integer = 0
    Protected m_strSelections As String = String.Empty
    Protected m_strResponses As String = String.Empty
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance


    ''' <summary>
    ''' A true "asynch" parameter turns the request into a save call, which writes its own response
    ''' and ends it, so no page rendering follows.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim bForSave As Boolean = False
        If Request.Params("asynch") <> String.Empty Then
            bForSave = Converter.ToBoolean(Request.Params("asynch"))
        End If

        If bForSave Then
            SaveCondition()
            Return
        End If

        VBaselineCondition.Title = "Define condition"
        VBaselineCondition.IconSrc = "../../../styles/images/Icon32x/SubPopulation.png"

        LoadCondition()
    End Sub

    Private Sub LoadCondition()
        Dim nConditionIdx As Integer = Request.Params("idx")
        ' Load and save both work on the sub-population stored under the "SubPopulation" key in
        ' WebCache, so it must be cached before this page is used. SaveCondition stores it back.
        Dim subPop As ISubPopulation = CType(WebCache.GetValue("SubPopulation"), ISubPopulation)
        ' A QuestionId of -1 marks an empty condition, so every field keeps its default.
        If subPop.GUIDefinition(nConditionIdx).QuestionId <> -1 Then
            Dim Quest As IQuestion = QuestionFactory.GetQuestion
            Quest.Id = subPop.GUIDefinition(nConditionIdx).QuestionId
            Quest.Refresh()
            m_strQuestionKey = Quest.Key
            m_strQuestionCaption = Quest.ShortCaption
            ' Escaping double quotes and turning CRLF into spaces keeps the caption valid inside a
            ' one-line, double-quoted script string.
            m_strQuestionCaption = m_strQuestionCaption.Replace("""", "\""")
            m_strQuestionCaption = m_strQuestionCaption.Replace(vbCrLf, " ")
            m_nQuestionType = Quest.Type
            m_isCloseQuestion = Quest.IsClosed.ToString.ToLower
            m_nConditionType = subPop.GUIDefinition(nConditionIdx).ConditionType
            m_strSelections = subPop.GUIDefinition(nConditionIdx).GetEntryCodesSelection
            If Quest.IsClosed Then
                ' Selections are entry codes separated by ';'. With "2;5" and responses whose
                ' codes are 1, 2 and 5, the flags come out false, true, true.
                Dim arrIdx As String() = m_strSelections.Split(";"c)
                For Each response As IResponse In Quest.Responses
                    Dim bSelected As Boolean = Array.IndexOf(arrIdx, response.EntryCode) <> -1
                    m_strResponses += "addResponse(new r('" & response.EntryCode & "','" & response.Caption.Replace("'", "\'") & "'," & bSelected.ToString.ToLower & "));"
                Next
            End If
        End If
    End Sub

    Private Sub SaveCondition()
        ' Clearing first makes the XML fragment the only content of the response.
        Response.Clear()
        Dim subpop As ISubPopulation = CType(WebCache.GetValue("SubPopulation"), ISubPopulation)

        Dim nIdx As Integer = Request.Params("idx")
        Dim strCondition As String = String.Empty
        ' An empty question key resets the condition to QuestionId -1, no selections and type 0,
        ' and strCondition stays empty.
        If Request.Params("q") = String.Empty Then
            subpop.GUIDefinition(nIdx).QuestionId = -1
            subpop.GUIDefinition(nIdx).SetSelections(String.Empty, String.Empty)
            subpop.GUIDefinition(nIdx).ConditionType = 0
        Else
            Dim Quest As IQuestion = QuestionFactory.GetQuestion
            Quest.Key = Request.Params("q")
            Quest.Refresh()
            subpop.GUIDefinition(nIdx).QuestionId = Quest.Id
            subpop.GUIDefinition(nIdx).ConditionType = CInt(Request.Params("t"))
            If Quest.IsClosed Then
                Dim Citems As String() = Request.Params("v").Split(";"c)
                Dim CitemsOnIndex As String = String.Empty
                ' Converts the posted entry codes into zero-based response positions in the order
                ' of Quest.Responses, not the order of the post. With codes A, B, C and v = "C;A",
                ' this gives "0;2".
                For nResponseIdx As Integer = 0 To Quest.Responses.Count() - 1
                    If Array.IndexOf(Citems, Quest.Responses.Item(nResponseIdx).EntryCode) <> -1 Then
                        If CitemsOnIndex <> String.Empty Then
                            CitemsOnIndex += ";"
                        End If
                        CitemsOnIndex += CStr(nResponseIdx)
                    End If
                Next
                subpop.GUIDefinition(nIdx).SetSelections(CitemsOnIndex, Request.Params("v"))
            Else
                ' Open questions have no responses to map, so the raw value is passed as both
                ' forms.
                subpop.GUIDefinition(nIdx).SetSelections(Request.Params("v"), Request.Params("v"))
            End If
            strCondition = subpop.GUIDefinition(nIdx).ToString
        End If
        WebCache.SetValue("SubPopulation", subpop)

        ' The reply is <r id="0"> holding the encoded condition text, and Response.End stops the
        ' page from going any further.
        Response.Write("<r id=""0"">" & Converter.HTMLEncode(strCondition) & "</r>")
        Response.End()
    End Sub
End Class
#End Region
