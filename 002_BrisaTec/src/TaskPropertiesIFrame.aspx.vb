Imports SyvonixCommon.Application

Public Class TaskPropertiesIFrame
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation

    ''' <summary>
    ''' Stays None unless a POST carries a non-empty Action, so a GET request never saves.
    ''' </summary>
    Protected m_nAction As eAction = eAction.None
    Protected m_nTaskId As Integer = 0

    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty

    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Request.HttpMethod = "POST" And Request.Params("Action") <> "" Then m_nAction = CInt(Request.Params("Action"))

        Select Case m_nAction
            Case eAction.Save
                SaveTask()
        End Select
    End Sub

    Private Sub SaveTask()
        ' TaskId 0 yields a new task. All editable fields are then overwritten from the posted
        ' form before Save is called.
        Dim MyTask As SyvonixProcess.ITask = SyvonixProcess.TasksFactory.GetTask(CType(Request.Params("TaskId"), Integer))
        ' StartHour is expected as "HH:MM", e.g. "08:30" gives Hour 8 and Minute 30. Without a
        ' colon, both stay 0.
        Dim arrTime() As String = Request.Params("StartHour").Split(":"c)

        With MyTask
            .Name = Request.Params("Caption")
            .Description = Request.Params("Description")
            .Type = CType(Request.Params("Type"), SyvonixProcess.eTaskType)

            .Periodicity.Frequence = CType(Request.Params("EveryType"), SyvonixProcess.eTaskFrequence)
            ' All four schedule fields are reset first, so a value left from an earlier frequency
            ' is not kept. EveryValue is then read only as WeekDay or Day, depending on the new
            ' frequency.
            .Periodicity.Day = 0
            .Periodicity.WeekDay = 0
            .Periodicity.Hour = 0
            .Periodicity.Minute = 0

            If .Periodicity.Frequence = SyvonixProcess.eTaskFrequence.EveryWeek Then
                .Periodicity.WeekDay = CType(Request.Params("EveryValue"), Integer)
            ElseIf .Periodicity.Frequence = SyvonixProcess.eTaskFrequence.EveryMonth Then
                .Periodicity.Day = CType(Request.Params("EveryValue"), Integer)
            End If

            If arrTime.Length > 1 Then
                .Periodicity.Hour = CInt(arrTime(0))
                .Periodicity.Minute = CInt(arrTime(1))
            End If

            ' The task is disabled only when the posted isDisabled equals "1"; any other value
            ' enables it.
            .IsDisabled = IIf(Request.Params("isDisabled") = "1", True, False)
            .Parameters = Request.Params("hdParameters")

            .InversionType = CType(Request.Params("inversionType"), SyvonixSurvey.eInversionType)

            .EmailId = CInt(Request.Params("EmailId"))

            ' SurveyId is cleared for every type that is not tied to a survey. Only the four
            ' listed types read the posted SurveyId.
            .SurveyId = 0
            If .Type = SyvonixProcess.eTaskType.LaunchBeforeMapping Or .Type = SyvonixProcess.eTaskType.ReloadData Or _
                .Type = SyvonixProcess.eTaskType.AnalyseData Or .Type = SyvonixProcess.eTaskType.LaunchAcquisition Then
                .SurveyId = CInt(Request.Params("SurveyId"))
            End If

            .FailTaskId = CInt(Request.Params("AbortedTaskId"))
            .SuccessTaskId = CInt(Request.Params("SuccessTaskId"))
        End With

        ' On failure the page gets ErrorId -1 and the exception message. On success it gets the
        ' saved Id, which is new for a task that started at 0.
        If Not MyTask.Save Then
            m_nErrorId = -1
            m_strErrorDescription = MyTask.LastException.Message
        Else
            m_nTaskId = MyTask.Id
        End If
    End Sub

    Private Sub TestConnection()
        ' Builds a query from hdParameters and reports either its exception message or the
        ' translated no-error message. Both are JavaScript-encoded so they can be embedded in
        ' script.
        Dim objQuery As SyvonixDAL.Query = SyvonixDAL.QueryFactory.GetQuery(Request.Params("hdParameters"))

        If Not IsNothing(objQuery.LastException) Then
            m_nErrorId = -1
            m_strErrorDescription = csFormatting.JavaScriptEncode(objQuery.LastException.Message)
        Else
            m_nErrorId = 0
            m_strErrorDescription = csFormatting.JavaScriptEncode(m_MyTranslation("MsgNoError"))
        End If
    End Sub

    ''' <summary>
    ''' These values match the integer posted in the Action field.
    ''' </summary>
    Public Enum eAction
        None = 0
        [Save] = 1
    End Enum
End Class
