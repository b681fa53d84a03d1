Option Explicit On 
Option Strict On
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SyvonixCommon

Imports SyvonixDAL
Imports SyvonixSurvey
Imports SyvonixUsers
Imports SyvonixProcess
Imports SyvonixExchange



''' <summary>
''' Prepares the email-sending frame. Page_Load sets a relative folder URL from the path
''' WriteXmlsOfCompanies returns, builds the option list of mail templates, then reads type and id
''' to decide what the id refers to. The type picks which field the id fills: a company, group or
''' user id, an email id, or a scheduled task. A scheduled task supplies its email id, and its
''' semicolon-separated user ids are expanded into parallel comma-separated lists of ids and quoted
''' display names. Display names wrap the address in already-escaped &amp;lt; and &amp;gt; entities.
''' </summary>
Public Class SendEmailIFrame
    Inherits System.Web.UI.Page


#Region "Declaration"

    'Types used for the constructor
    Enum eItemType
        ''' <summary>
        ''' The negative values name a source for the mail, an email or a scheduled task, rather
        ''' than a company, group or user.
        ''' </summary>
        FROM_ScheduledTask = -2
        FROM_Email = -1
        company = 0
        group = 1
        user = 2
    End Enum

    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected m_strFolderName As String = ""
    Protected m_strEmailList As String = ""
    ''' <summary>
    ''' Defaults to company, so an id sent without a type is read as a company id.
    ''' </summary>
    Protected m_nItemType As eItemType = eItemType.company
    Protected m_nEmailId As Integer = 0
    Protected m_nCompanyId As Integer = 0
    Protected m_nGroupId As Integer = 0
    Protected m_nUserId As Integer = 0
    Protected m_strUserName As String = ""
    ''' <summary>
    ''' Filled only for a scheduled task; entry n of the id list belongs to entry n of the name
    ''' list.
    ''' </summary>
    Protected m_strArrUserId As String = ""
    Protected m_strArrUserName As String = ""
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()

#End Region

#Region "Public procedures and functions"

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
        m_strFolderName = "../../.." & AppContext.GetPathAsUrl(WriteXmlsOfCompanies("usrLst\", ""))

        LoadEmailList()

        ' Under Option Strict this is a numeric conversion: non-numeric text throws, and a number
        ' outside the enum matches no case below, so the id is ignored.
        If Request.Params("type") <> "" Then
            m_nItemType = CType(Request.Params("type"), eItemType)
        End If

        If Request.Params("id") <> "" Then
            Select Case m_nItemType
                Case eItemType.company
                    m_nCompanyId = CInt(Request.Params("id"))
                Case eItemType.group
                    m_nGroupId = CInt(Request.Params("id"))
                Case eItemType.user
                    m_nUserId = CInt(Request.Params("id"))
                    Dim MyUser As New User(m_nUserId)
                    m_strUserName = MyUser.Name & " &lt;" & MyUser.Email & "&gt;"
                Case eItemType.FROM_Email
                    m_nEmailId = CInt(Request.Params("id"))
                Case eItemType.FROM_ScheduledTask
                    Dim nScheduledTaskId As Integer = CInt(Request.Params("id"))
                    ' A task id of 0 leaves every field at its default.
                    If nScheduledTaskId <> 0 Then
                        Dim myTask As ITask = TasksFactory.GetTask(nScheduledTaskId)
                        m_nEmailId = myTask.EmailId

                        Dim arrStrParameters() As String = myTask.Parameters.Split(";"c)

                        Dim cpt As Integer = 0
                        Dim MyUserCollection As New UserCollection
                        For cpt = 0 To UBound(arrStrParameters, 1)
                            'An entry that names no user (empty after a trailing ";", not a number, deleted user) is skipped
                            Dim nUserId As Integer
                            If Not Integer.TryParse(arrStrParameters(cpt), nUserId) Then Continue For
                            Dim MyUser As User = CType(MyUserCollection.GetObjectById(nUserId), User)
                            If IsNothing(MyUser) Then Continue For
                            ' Commas go only between entries, so users 12 and 40 give
                            ' m_strArrUserId "12,40" and two double-quoted names joined by a
                            ' comma.
                            If m_strArrUserId <> "" Then m_strArrUserId &= ","
                            If m_strArrUserName <> "" Then m_strArrUserName &= ","
                            m_strArrUserId &= MyUser.Id
                            m_strArrUserName &= """" & MyUser.Name & " &lt;" & MyUser.Email & "&gt;"""
                            MyUser = Nothing
                        Next
                    End If

            End Select

        End If

    End Sub

    Private Sub LoadEmailList()
        Dim myMail As IMailTemplate
        For Each myMail In MailFactory.GetMailTemplateCollection
            ' Each template becomes an option with its id as value and its name as text. Line
            ' breaks in the description become <br>, and the whole result is HTML-encoded so it
            ' fits inside the double-quoted desc attribute.
            m_strEmailList &= csFormatting.GetSelectOption(CStr(myMail.Id), myMail.Name, False, " desc=""" & HtmlEncode(myMail.Description.Replace(ControlChars.CrLf, "<br>")) & """")
            myMail = Nothing
        Next
    End Sub

End Class
