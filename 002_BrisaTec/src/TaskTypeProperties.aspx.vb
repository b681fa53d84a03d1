Option Explicit On 
Option Strict On

Imports SyvonixDAL
Imports SyvonixCommon.AppContext
Imports SyvonixCommon.AppConstants
Imports SyvonixCommon.WebAppHelper
Imports SyvonixCommon.csThreadCulture

Imports SyvonixUsers
Imports SyvonixExchange

''' <summary>
''' Summary description for TaskType
''' </summary>

Partial Public Class TaskTypeProperties
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Translation is indexed by resource key, for example "frmTaskTypeProperties" or "optNoneM",
    ''' and each lookup gives the display text used for titles and option labels.
    ''' </summary>
    Protected m_MyTranslation As SyvonixCommon.Translation = GetTranslation()
    Protected MyBaseline As VBaseline

    Protected m_strTasksAbortedOption As String = ""
    Protected m_strEmailOption As String = ""

    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    ''' <summary>
    ''' Set in Page_Load from the TaskId request parameter; LoadEmailsList reads its EmailId, so
    ''' this must be assigned before that call.
    ''' </summary>
    Private m_MyTaskType As csTasksType
    Protected m_nMaxAttempts As Integer = 0
    Protected m_nHour As Integer = 0
    Protected m_nMinute As Integer = 0
    Protected m_strCaption As String = ""

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        MyBaseline.Title = m_MyTranslation("frmTaskTypeProperties")

        MyBaseline.IconSrc = "../../../Styles/Images/Icon32x/Task.png"

        m_MyTaskType = New csTasksType(CInt(Request.Params("TaskId")))
        m_strCaption = m_MyTaskType.Caption

        'Set default values
        m_nMaxAttempts = m_MyTaskType.MaxAttempts
        ' The timeout is split with integer division and Mod, so 135 minutes gives m_nHour 2 and
        ' m_nMinute 15, and 45 minutes gives 0 and 45.
        m_nHour = m_MyTaskType.TimeOutInMinutes \ 60
        m_nMinute = m_MyTaskType.TimeOutInMinutes Mod 60

        ' Must stay after m_MyTaskType is created, because each option's selected state is
        ' computed from m_MyTaskType.EmailId.
        LoadEmailsList()
    End Sub

    Private Sub LoadEmailsList()

        Dim colMailTemplates As IMailTemplateCollection = MailFactory.GetMailTemplateCollection
        Dim Mail As IMailTemplate

        ' This assignment, not an append, starts the option markup, with value 0 meaning no email;
        ' it is marked selected when the task type has EmailId 0.
        m_strEmailOption = csFormatting.GetSelectOption(CStr(0), m_MyTranslation("optNoneM"), m_MyTaskType.EmailId = 0, "")

        For Each Mail In colMailTemplates
            ' Each mail template adds one option keyed by its Id, and an option is marked selected
            ' when its Id equals the task type's EmailId.
            m_strEmailOption = m_strEmailOption & csFormatting.GetSelectOption(CStr(Mail.Id), Mail.Name, m_MyTaskType.EmailId = Mail.Id, "")
            Mail = Nothing
        Next

    End Sub

End Class
