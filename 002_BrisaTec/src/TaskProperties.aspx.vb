Imports SyvonixCommon.Constants
Imports System.Web.UI
Imports SyvonixCommon.Application

Public Class TaskProperties
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation

    Protected m_strTaskName As String = ""
    Protected m_strTaskDescription As String = ""
    Protected m_nSurveyId As Integer = 0
    Protected m_nTaskId As Integer = 0
    ''' <summary>
    ''' These m_str*Option fields hold ready-made &lt;option&gt; markup for the page's select lists.
    ''' The Load* methods build them with &amp;=, so each must be empty before its method runs.
    ''' </summary>
    Protected m_strEveryOptions As String = ""
    Protected m_strEveryMonthOptions As String = ""
    Protected m_strEveryWeekOptions As String = ""
    Protected m_strHourOption As String = ""
    Protected m_strMinOption As String = ""
    Protected m_strHourOptionForTask4 As String = ""
    Protected m_strMinOptionForTask4 As String = ""
    Protected m_nTaskType As Integer = 0
    Protected m_strTypeOption As String = ""
    Protected m_strEmailOption As String = ""
    Protected m_strParameters As String = ""
    Protected m_nInversionType As Integer = 0
    Protected m_strSurvey As String = ""
    ''' <summary>
    ''' Holds " checked " or an empty string, and is inserted straight into the disabled checkbox
    ''' tag.
    ''' </summary>
    Protected m_strIsDisabled As String = ""

    Protected m_isAdministrativTasks As Boolean = False
    ''' <summary>
    ''' Holds a CSS display value: "none" by default, and set to "block" by Page_Load.
    ''' </summary>
    Protected m_strStartOtherTasks As String = "none"

    Protected m_strTaskSuccess As String = ""
    Protected m_strTaskFailure As String = ""

    ''' <summary>
    ''' These start as " checked", so a new task shows all three recycle-bin boxes ticked. Only
    ''' LoadRecycleBins can clear them.
    ''' </summary>
    Protected m_strEmptyCompanies As String = " checked"
    Protected m_strEmptySurveys As String = " checked"
    Protected m_strEmptyRights As String = " checked"

    Protected WithEvents VBaselineTask As VBaseline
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

    '****************************
    ' Handles the load of page
    '****************************
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        VBaselineTask.Title = m_MyTranslation("frmTaskProperties")
        VBaselineTask.Description = m_MyTranslation("lblTaskPropertiesDescription")
        VBaselineTask.IconSrc = "../../Styles/Images/Icon32x/Task.png"

        ' The value is converted implicitly to Integer. A missing TaskId gives 0, which LoadTask
        ' treats as a new task, while a non-numeric value throws.
        m_nTaskId = Request.Params("TaskId")
        m_isAdministrativTasks = True
        m_strStartOtherTasks = "block"
        ' LoadTask reads m_nTaskId, so it must run after the assignment above.
        LoadTask()
    End Sub

    Private Sub LoadTask()
        Dim MyTask As SyvonixProcess.ITask = SyvonixProcess.TasksFactory.GetTask(m_nTaskId)
        ' An Id of 0 marks a new task. It gets a translated default name and a type chosen from
        ' the optional "sry" survey parameter.
        If MyTask.Id = 0 Then
            MyTask.Name = m_MyTranslation("txtNew")
            Dim nSurveyId As Integer = 0
            ' When sry is given, the new task is bound to that survey and defaults to AnalyseData.
            ' Otherwise it becomes an administrative task.
            If Request.Params("sry") <> String.Empty Then nSurveyId = CInt(Request.Params("sry"))
            If nSurveyId <> 0 Then
                MyTask.SurveyId = nSurveyId
                MyTask.Type = SyvonixProcess.eTaskType.AnalyseData
            Else
                MyTask.Type = SyvonixProcess.eTaskType.AdministrativTask
            End If
        End If

        m_strTaskName = MyTask.Name
        m_strTaskDescription = MyTask.Description
        m_strIsDisabled = IIf(MyTask.IsDisabled = True, " checked ", "")

        ' Order matters: LoadType reads the Type and SurveyId set above, and the last two loaders
        ' branch on Type.
        LoadType(MyTask)
        LoadTimeOfExecution(MyTask)
        LoadAllTasks(MyTask)
        LoadEmail(MyTask)
        LoadSurvey(MyTask)
        LoadInvertAndReload(MyTask)
        LoadRecycleBins(MyTask)
    End Sub

    Private Sub LoadType(ByVal MyTask As SyvonixProcess.ITask)
        m_nTaskType = CType(MyTask.Type, Integer)

        m_strTypeOption = ""
        ' By default six types are offered. A new task bound to a survey (Id 0, SurveyId not 0) is
        ' limited to the four survey-related types.
        Dim arrAvailablesTask() As Integer = {SyvonixProcess.eTaskType.AdministrativTask, SyvonixProcess.eTaskType.LaunchAfterMapping, _
                                              SyvonixProcess.eTaskType.LaunchBeforeMapping, SyvonixProcess.eTaskType.ReloadData, _
                                              SyvonixProcess.eTaskType.LaunchAcquisition, SyvonixProcess.eTaskType.AnalyseData}
        If MyTask.Id = 0 And MyTask.SurveyId <> 0 Then
            arrAvailablesTask = {SyvonixProcess.eTaskType.LaunchBeforeMapping, SyvonixProcess.eTaskType.LaunchAcquisition, _
                                 SyvonixProcess.eTaskType.AnalyseData, SyvonixProcess.eTaskType.ReloadData}
        End If

        For i As Integer = 0 To arrAvailablesTask.Length - 1
            Dim strSelected As String = ""
            If CType(MyTask.Type, Integer) = arrAvailablesTask(i) Then
                strSelected = " selected"
            End If
            ' The label key is "lblTasks" plus the numeric type, e.g. value 3 gives "lblTasks3".
            ' ReloadData instead gets fixed English text.
            Dim strDescription As String = CStr(IIf(arrAvailablesTask(i) <> SyvonixProcess.eTaskType.ReloadData, m_MyTranslation("lblTasks" & arrAvailablesTask(i)), "Reload survey data"))
            m_strTypeOption &= "<option " & strSelected & " value=""" & arrAvailablesTask(i) & """>" & strDescription & "</option>"
        Next
    End Sub

    Private Sub LoadTimeOfExecution(ByVal MyTask As SyvonixProcess.ITask)
        ' Option values are the list positions 0–4. The option whose position equals the numeric
        ' Frequence is selected, e.g. Frequence 2 selects "optEveryWeek".
        Dim arrType As String() = Split("optNotPlan,optEveryMonth,optEveryWeek,optEveryDay,optEveryHour", ",")
        Dim nCount As Integer

        '--Every options
        Dim strClass As String = ""
        For nCount = 0 To UBound(arrType)
            If CType(MyTask.Periodicity.Frequence, Integer) = nCount Then
                strClass = " selected"
            Else
                strClass = ""
            End If
            m_strEveryOptions &= "<option" & strClass & " value=""" & nCount & """>" & m_MyTranslation(arrType(nCount)) & "</option>"
        Next

        '--Every month options
        For nCount = 1 To 31
            ' Day 1–31 is marked selected only when the frequency is EveryMonth, so a stored Day
            ' left over from another frequency is ignored.
            If MyTask.Periodicity.Frequence = SyvonixProcess.eTaskFrequence.EveryMonth And MyTask.Periodicity.Day = nCount Then
                strClass = " selected"
            Else
                strClass = ""
            End If
            m_strEveryMonthOptions &= "<option" & strClass & " value=""" & nCount & """>" & FormatNumberToString(nCount, 2) & "</option>"
        Next

        '--Every week options
        Dim arrWeekType As String() = Split(m_MyTranslation("optWeekDays"), ",")
        For nCount = 0 To UBound(arrWeekType)
            If MyTask.Periodicity.Frequence = SyvonixProcess.eTaskFrequence.EveryWeek And MyTask.Periodicity.WeekDay = nCount Then
                strClass = " selected"
            Else
                strClass = ""
            End If
            m_strEveryWeekOptions &= "<option" & strClass & " value=""" & nCount & """>" & arrWeekType(nCount) & "</option>"
        Next

        '--Hour options
        For nCount = 0 To 23
            If MyTask.Periodicity.Hour = nCount Then
                strClass = " selected"
            Else
                strClass = ""
            End If
            ' Here both value and label come from FormatNumberToString, while the selection
            ' compares the raw integer Hour.
            m_strHourOption &= "<option" & strClass & " value=""" & FormatNumberToString(nCount, 2) & """>" & FormatNumberToString(nCount, 2) & "</option>"
        Next

        '--Minute options
        For nCount = 0 To 59
            If MyTask.Periodicity.Minute = nCount Then
                strClass = " selected"
            Else
                strClass = ""
            End If
            m_strMinOption &= "<option" & strClass & " value=""" & FormatNumberToString(nCount, 2) & """>" & FormatNumberToString(nCount, 2) & "</option>"
        Next

        '--Task 4 Hour options
        For nCount = 0 To 12
            ' This second hour list covers only 0–12. A stored Hour above 12 selects none of its
            ' options.
            If MyTask.Periodicity.Hour = nCount Then
                strClass = " selected"
            Else
                strClass = ""
            End If
            m_strHourOptionForTask4 &= "<option" & strClass & " value=""" & nCount & """>" & FormatNumberToString(nCount, 2) & "</option>"
        Next

        '--Task 4 Minute options
        For nCount = 0 To 55 Step 5
            If MyTask.Periodicity.Minute = nCount Then
                strClass = " selected"
            Else
                strClass = ""
            End If
            m_strMinOptionForTask4 &= "<option" & strClass & " value=""" & nCount & """>" & FormatNumberToString(nCount, 2) & "</option>"
        Next
    End Sub

    Private Sub LoadAllTasks(ByVal MyTask As SyvonixProcess.ITask)
        Dim collTask As SyvonixProcess.ITaskCollection = SyvonixProcess.TasksFactory.GetCollection()
        Dim nCount As Integer
        Dim strClass As String = ""

        ' One pass builds both the success list and the failure list. Both list every task except
        ' this one, so a task cannot be chained to itself.
        For nCount = 0 To collTask.Count - 1
            If MyTask.Id <> collTask(nCount).Id Then

                Dim SubTask As SyvonixProcess.ITask = collTask(nCount)

                '---All tasks for the SuccessfullTask
                If SubTask.Id = MyTask.SuccessTaskId Then strClass = " selected" Else strClass = ""
                ' Task names are HTML-encoded because they are user-entered text placed inside
                ' option markup.
                m_strTaskSuccess &= "<option" & strClass & " value=""" & SubTask.Id & """>" & Server.HtmlEncode(SubTask.Name) & "</option>"

                '---All tasks for the AbortedTask
                If SubTask.Id = MyTask.FailTaskId Then strClass = " selected" Else strClass = ""
                m_strTaskFailure &= "<option" & strClass & " value=""" & SubTask.Id & """>" & Server.HtmlEncode(SubTask.Name) & "</option>"

                SubTask = Nothing
            End If
        Next
    End Sub

    Private Sub LoadEmail(ByVal MyTask As SyvonixProcess.ITask)
        ' The first entry has value 0 and means no e-mail. SaveTask reads the chosen value back
        ' into EmailId with CInt.
        m_strEmailOption = csFormatting.GetSelectOption(0, m_MyTranslation("optNoneM"), False, "")
        For Each mailTemplate As SyvonixExchange.IMailTemplate In SyvonixExchange.MailFactory.GetMailTemplateCollection
            m_strEmailOption &= csFormatting.GetSelectOption(mailTemplate.Id, mailTemplate.Name, MyTask.EmailId = mailTemplate.Id, "")
            mailTemplate = Nothing
        Next
    End Sub

    Private Sub LoadSurvey(ByVal MyTask As SyvonixProcess.ITask)
        ' The placeholder uses value -1, and its label already contains the encoded "&gt;".
        m_strSurvey = csFormatting.GetSelectOption(-1, "----------------------------------------------------------------------&gt;", False, "")
        Dim collSurvey As SyvonixSurvey.ISurveyCollection = SyvonixSurvey.SurveyFactory.GetCollection()
        For nCount As Integer = 0 To collSurvey.Count - 1
            Dim Survey As SyvonixSurvey.ISurvey = collSurvey(nCount)
            ' The option is selected when the survey Id equals the task's SurveyId. A SurveyId of
            ' 0 matches no survey, which leaves the placeholder first in the list.
            m_strSurvey &= csFormatting.GetSelectOption(Survey.Id, Server.HtmlEncode(Survey.Name), Survey.Id = MyTask.SurveyId, "")
            Survey = Nothing
        Next
    End Sub

    Private Sub LoadRecycleBins(ByVal MyTask As SyvonixProcess.ITask)
        ' New tasks and non-administrative tasks exit here, keeping all three default " checked"
        ' values.
        If MyTask.Id = 0 Or MyTask.Type <> SyvonixProcess.eTaskType.AdministrativTask Then Exit Sub
        ' Parameters is a semicolon list with exact, case-sensitive names. For example,
        ' "Company;Right" ticks companies and rights and clears surveys.
        Dim arrBins() As String = Split(MyTask.Parameters, ";")
        m_strEmptyCompanies = IIf(Array.IndexOf(arrBins, "Company") >= 0, " checked", "")
        m_strEmptySurveys = IIf(Array.IndexOf(arrBins, "Survey") >= 0, " checked", "")
        m_strEmptyRights = IIf(Array.IndexOf(arrBins, "Right") >= 0, " checked", "")
    End Sub

    Private Sub LoadInvertAndReload(ByVal MyTask As SyvonixProcess.ITask)
        ' Parameters and InversionType are shown only for AnalyseData tasks. For other types they
        ' stay an empty string and 0.
        If MyTask.Type = SyvonixProcess.eTaskType.AnalyseData Then
            m_strParameters = MyTask.Parameters
            m_nInversionType = CType(MyTask.InversionType, Integer)
        End If
    End Sub
End Class
