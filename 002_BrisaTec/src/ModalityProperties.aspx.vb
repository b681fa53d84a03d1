' Shows and saves the properties of one or more responses of a survey question, taken from a
' question collection cached under the "loc" parameter. Without a Save action, Page_Load fills the
' page: GetSurveySettings finds the question by "q" and the first response of the ";"-separated
' "r" list. It copies that response's caption, value, sort flag and formatting into protected
' fields and passes its level, sub-population, weighting and universe ids to the LSWU control.
' With the Save action, SaveProperties applies the request parameters to every listed response and
' stores the collection back in the cache. It then replies with a small XML status element instead
' of the page.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class ModalityProperties
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents LSWUCtrl As LSWUControl
    Protected m_MyTranslation As SyvonixCommon.Translation = AppContext.GetTranslation
    Protected m_isShowLWSU As String = String.Empty
    Protected m_strLocation As String = String.Empty
    Protected m_strQuestionKey As String = String.Empty
    Protected m_strResponseEntryCode As String = String.Empty
    Protected m_strName As String = String.Empty
    Protected m_strValue As String = String.Empty
    ''' <summary>
    ''' Stays True unless GetSurveySettings reads the first response's own setting.
    ''' </summary>
    Protected m_IsAllowSort As Boolean = True
    ''' <summary>
    ''' Comma-separated style argument built by InitFormatting; it stays empty when no response was
    ''' found.
    ''' </summary>
    Protected m_strStyleArgument As String = String.Empty

    ''' <summary>
    ''' Filled from the numeric "action" parameter: "1" selects Save and any other number renders
    ''' the page, while non-numeric text makes the conversion throw.
    ''' </summary>
    Private Enum eAction
        None
        [Save]
    End Enum
    Private m_nAction As eAction = eAction.None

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

    Private m_MyRight As SyvonixUsers.Right = AppContext.GetRight
    Private m_MySurvey As SyvonixSurvey.ISurvey = Nothing
    Protected WithEvents VBaselineProperties As VBaseline
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Request.Params("action") <> String.Empty Then
            m_nAction = CType(Request.Params("action"), eAction)
        End If

        Select Case m_nAction
            Case eAction.Save
                SaveProperties()

            Case Else

                VBaselineProperties.Title = m_MyTranslation.Item("frmResponseProperties")
                VBaselineProperties.Description = m_MyTranslation.Item("lblResponsePropertiesDescription")
                VBaselineProperties.IconSrc = "../../../Styles/Images/Icon32x/Settings.png"
                m_MySurvey = AppContext.GetSurvey()
                ' GetSurveySettings runs before LoadLSWU and also fills the caption, value, sort
                ' and style fields; it returns Nothing when the cache entry, the question or the
                ' response is not found.
                LSWUCtrl.LoadLSWU(m_MySurvey, GetSurveySettings)

                With m_MyRight.Analyse
                    ' The LSWU block is hidden only when the user may see none of sub-population,
                    ' level, universe and weighting.
                    If Not (.Item("SubPopulation").Visible) And Not (.Item("Level").Visible) And Not (.Item("Universe").Visible) And Not (.Item("Weighting").Visible) Then
                        m_isShowLWSU = "display:none"
                    End If
                End With
        End Select
    End Sub

    Private Function GetSurveySettings() As SyvonixSurvey.ISurveySettings
        ' Check if the question collection is in cache
        m_strLocation = Request.Params("loc")
        Dim questions As SyvonixSurvey.IQuestionCollection = CType(WebCache.GetValue(m_strLocation), SyvonixSurvey.IQuestionCollection)
        If IsNothing(questions) Then
            Return Nothing
        End If

        ' Get the question
        m_strQuestionKey = Request.Params("q")
        Dim objQuestion As SyvonixSurvey.IQuestion = questions.GetFromUniqueIdentifier(m_strQuestionKey)
        If IsNothing(objQuestion) Then
            Return Nothing
        End If

        ' A quick reffresh of the question properties
        objQuestion.Refresh()

        ' Retrieve the response
        m_strResponseEntryCode = Request.Params("r")

        ' Several entry codes may come separated by ";", but only the first one's values are
        ' shown, while saving applies to all of them.
        Dim arrEntryCodes As String() = m_strResponseEntryCode.Split(";"c)

        Dim objResponse As SyvonixSurvey.IResponse = objQuestion.Responses.GetFromUniqueIdentifier(arrEntryCodes(0))
        If IsNothing(objResponse) Then
            Return Nothing
        End If

        ' LSWU
        Dim surveySettings As SyvonixSurvey.ISurveySettings = SyvonixSurvey.SurveySettingsFactory.GetDefault
        ' Init the following values with ones of the first response
        surveySettings.LevelId = objResponse.Properties.LevelId
        surveySettings.SubPopulationId = objResponse.Properties.SubPopulationId
        surveySettings.WeightingId = objResponse.Properties.WeightingId
        surveySettings.UniverseId = objResponse.Properties.UniverseId

        ' Style
        m_strName = objResponse.Caption
        m_IsAllowSort = objResponse.Settings.AllowSort
        m_strValue = objResponse.Value
        Me.InitFormatting(objResponse)

        Return surveySettings
    End Function

    ''' <summary>
    ''' Booleans are lowercased; a bold, non-italic, non-underlined response with colors #2e3442 and
    ''' #ffffff gives true,false,false,'#2e3442','#ffffff' when the encoding leaves those colors
    ''' unchanged.
    ''' </summary>
    Private Sub InitFormatting(ByVal Response As SyvonixSurvey.IResponse)
        Dim strIsBold As String = String.Empty, strIsItalic As String = String.Empty, strIsUnderline As String = String.Empty
        Dim strForeColor As String = String.Empty, strBackColor As String = String.Empty

        strIsBold = Response.Formatting.isBold.ToString.ToLower()
        strIsItalic = Response.Formatting.isItalic.ToString.ToLower()
        strIsUnderline = Response.Formatting.isUnderline.ToString.ToLower()
        strForeColor = csFormatting.JavaScriptEncode(Response.Formatting.HexaForeColor)
        strBackColor = csFormatting.JavaScriptEncode(Response.Formatting.HexaBackColor)
        m_strStyleArgument = String.Format("{0},{1},{2},'{3}','{4}'", strIsBold, strIsItalic, strIsUnderline, strForeColor, strBackColor)
    End Sub

    ''' <summary>
    ''' Each failure (missing collection, question or any listed response) is logged and answered
    ''' with an r element of id 1 holding the HTML-encoded message; success answers with an empty r
    ''' element of id 0, and every exit ends the response so no page markup follows.
    ''' </summary>
    Private Sub SaveProperties()
        ' Clearing first keeps any buffered output out of the status reply.
        Response.Clear()

        ' Check if the question collection is in cache
        m_strLocation = Request.Params("loc")
        Dim questions As SyvonixSurvey.IQuestionCollection = CType(WebCache.GetValue(m_strLocation), SyvonixSurvey.IQuestionCollection)
        If IsNothing(questions) Then
            Dim ex As Exception = New Exception(String.Format("Cannot found the collection of questions from '{0}' in cache", m_strLocation))
            SyvonixLogs.LogEvent.AddEvent(ex)
            Response.Write(String.Format("<r id=""1"">{0}</r>", Converter.HTMLEncode(ex.Message)))
            Response.End()
            Exit Sub
        End If

        ' Get the question
        m_strQuestionKey = Request.Params("q")
        Dim objQuestion As SyvonixSurvey.IQuestion = questions.GetFromUniqueIdentifier(m_strQuestionKey)
        If IsNothing(objQuestion) Then
            Dim ex As Exception = New Exception("Cannot found the question into the collection")
            SyvonixLogs.LogEvent.AddEvent(ex)
            Response.Write(String.Format("<r id=""1"">{0}</r>", Converter.HTMLEncode(ex.Message)))
            Response.End()
            Exit Sub
        End If

        ' Retrieve the response
        m_strResponseEntryCode = Request.Params("r")
        Dim arrEntryCodes As String() = m_strResponseEntryCode.Split(";"c)

        ' Responses handled before a missing one are already updated in the question's list, but
        ' the collection is then not written back to the cache.
        For Each e As String In arrEntryCodes
            Dim objResponse As SyvonixSurvey.IResponse = objQuestion.Responses.GetFromUniqueIdentifier(e)
            If IsNothing(objResponse) Then
                Dim ex As Exception = New Exception("Cannot found the response")
                SyvonixLogs.LogEvent.AddEvent(ex)
                Response.Write(String.Format("<r id=""1"">{0}</r>", Converter.HTMLEncode(ex.Message)))
                Response.End()
                Exit Sub
            End If

            ' Caption & value
            If arrEntryCodes.Length = 1 And Request.Params("rName") <> String.Empty Then
                objResponse.Caption = Request.Params("rName")
            End If
            If arrEntryCodes.Length = 1 And Request.Params("rValue") <> String.Empty Then
                objResponse.Value = Request.Params("rValue")
            End If

            ' AllowSort
            If Request.Params("sort") <> String.Empty Then
                ' Sort and LSWU apply to every listed response; an empty or missing parameter
                ' leaves that setting as it was.
                objResponse.Settings.AllowSort = Converter.ToBoolean(Request.Params("sort"))
            End If

            ' LSWU
            If Request.Params("LSWU") <> String.Empty Then
                objResponse.Properties = SyvonixSurvey.ItemPropertiesFactory.FromKey(Request.Params("LSWU"))
            End If

            ' Style
            ' ie. : b|i|u|fC=#2e3442|bC=#ffffff
            If Request.Params("style") <> String.Empty Then
                ' Formatting is reset to plain black on white before parsing, so any flag absent
                ' from the string is cleared; "b|fC=#2e3442" gives bold on, italic and underline
                ' off, fore color #2e3442 and back color #ffffff.
                Dim arrStyle As String() = Request.Params("style").Split("|"c)

                With objResponse.Formatting
                    .isBold = False
                    .isItalic = False
                    .isUnderline = False
                    .HexaForeColor = "#000000"
                    .HexaBackColor = "#ffffff"

                    For i As Integer = 0 To arrStyle.Length - 1
                        If arrStyle(i) = "b" Then
                            .isBold = True
                        ElseIf arrStyle(i) = "i" Then
                            .isItalic = True
                        ElseIf arrStyle(i) = "u" Then
                            .isUnderline = True
                        ElseIf arrStyle(i).IndexOf("=") <> -1 Then
                            ' Only the first two parts count: "fC=" sets an empty color, other
                            ' keys are ignored, and text after a second "=" is dropped.
                            Dim arrKeyValue As String() = arrStyle(i).Split("="c)
                            If arrKeyValue.Length > 1 Then
                                If arrKeyValue(0) = "fC" Then ' ForeColor
                                    .HexaForeColor = arrKeyValue(1)
                                ElseIf arrKeyValue(0) = "bC" Then ' BackColor
                                    .HexaBackColor = arrKeyValue(1)
                                End If
                            End If
                        End If
                    Next
                End With
            End If

            objQuestion.Responses.Update(objResponse)
        Next

        ' Save new values in cache
        questions.Update(objQuestion)
        ' The collection goes back under the same "loc" key it was read from.
        WebCache.SetValue(m_strLocation, questions)

        ' Everything seams to be fine
        Response.Write("<r id=""0""/>")
        Response.End()
    End Sub
End Class
