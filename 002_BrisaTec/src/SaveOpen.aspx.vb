Imports Analysis.UserData
Imports SyvonixAnalysis.Report
Imports BrisaTec.mdUsefull
Imports System.IO
Imports Analysis.Common
Imports Analysis.Engine
Imports Analysis

Imports SyvonixAnalysis.QaUserdata
Imports SyvonixAnalysis.UserData
Imports SyvonixUsers
Imports SyvonixCommon
Imports SyvonixAnalysis
Imports SyvonixAnalysis.Common
Imports SyvonixSurvey

''' <summary>
''' Save manager.
''' </summary>
Public Class SaveOpen
    Inherits System.Web.UI.Page

#Region "Accessible Members"

#Region "Application variables / Constants"
#End Region

#Region "Page/Session Variables"

    ''' <summary>
    ''' Stays empty unless Type selects eSaveProfile; LoadProfile then sets it to a "../.." relative
    ''' URL of the temporary XML file that lists the user's profiles.
    ''' </summary>
    Protected m_strFileName As String = String.Empty
    ''' <summary>
    ''' Field initializers run once per request when the page object is built, so the translation
    ''' and user come from the current AppContext.
    ''' </summary>
    Protected m_MyTranslation As Translation = AppContext.GetTranslation()

    Protected m_strFormTitle As String = String.Empty
    Protected m_strButtonCaption As String = String.Empty
    Protected m_strTypeLabel As String = String.Empty

    ''' <summary>Type of save/open being requested</summary>
    Protected m_nType As eType

    ''' <summary>
    ''' Level of the "Profiles" right, set in Page_Load; virtual users with any nonzero level are
    ''' lowered to 1.
    ''' </summary>
    Protected m_nProfileSaveLevel As Integer = 0
    Protected m_MyUser As User = AppContext.GetUser()

    ''' <summary>
    ''' Both flags hold the literal "none" here, and the eSaveProfile branch assigns "none" again,
    ''' so they never change in this code.
    ''' </summary>
    Protected m_strIsApplyToAll As String = "none"
    Protected m_strIsUseDefaultCheckBox As String = "none"
    Protected m_strMsgReplace As String = String.Empty

    ''' <summary>
    ''' Button captions and tooltips for the apply-to choices stay empty until the eSaveProfile
    ''' branch fills them; the "apply to all" pair stays empty in every case.
    ''' </summary>
    Protected m_strCmdApplyToUser As String = String.Empty
    Protected m_strCmdApplyToGroup As String = String.Empty
    Protected m_strCmdApplyToCompany As String = String.Empty
    Protected m_strCmdApplyToAll As String = String.Empty

    Protected m_strTTCmdApplyToUser As String = String.Empty
    Protected m_strTTCmdApplyToGroup As String = String.Empty
    Protected m_strTTCmdApplyToCompany As String = String.Empty
    Protected m_strTTCmdApplyToAll As String = String.Empty
#End Region

#End Region

#Region "Private members"


#Region "Page/Session Variables"
    Private m_MySurvey As ISurvey = Nothing

#End Region

#End Region

#Region "Page Components"
    Private AppSettings As AppSettings = AppSettings.GetInstance
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance

#Region "Enumerations"

    Public Enum eType
        eSaveProfile = 0
    End Enum

#End Region
#End Region

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Order matters: the right level and survey are read first, because LoadProfile needs
    ''' m_MySurvey to fetch the profiles.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Gets the used Profile save level to save profiles
        Dim MyRight As Right = AppContext.GetRight
        m_nProfileSaveLevel = MyRight.Analyse("Profiles").Level

        ' Example: a virtual user with level 3 ends with level 1, while level 0 stays 0, so
        ' virtual users keep at most level 1.
        If AppContext.GetUser.IsVirtual And m_nProfileSaveLevel <> 0 Then m_nProfileSaveLevel = 1

        m_MySurvey = AppContext.GetSurvey()

        ' The string parameter is converted to the enum; any value with no Case below leaves every
        ' caption empty and writes no XML file.
        m_nType = Request.Params("Type")
        ' Builds the page according to the type of save/open
        Select Case m_nType
            Case eType.eSaveProfile
                m_strFormTitle = m_MyTranslation("frmSave")
                m_strButtonCaption = m_MyTranslation("cmdSave")
                m_strMsgReplace = m_MyTranslation("MsgConfirmReplaceProfile")
                m_strTypeLabel = m_MyTranslation("lblSaveQuestionsIn")

                m_strCmdApplyToUser = m_MyTranslation("cmdProfileOfUser")
                m_strCmdApplyToGroup = m_MyTranslation("cmdProfileOfGroup")
                m_strCmdApplyToCompany = m_MyTranslation("cmdProfileOfCompany")
                ' There is no "apply to all" option for profiles, so its caption and tooltip stay
                ' empty.
                m_strCmdApplyToAll = ""

                m_strTTCmdApplyToUser = m_MyTranslation("ttCmdProfileOfUser")
                m_strTTCmdApplyToGroup = m_MyTranslation("ttCmdProfileOfGroup")
                m_strTTCmdApplyToCompany = m_MyTranslation("ttCmdProfileOfCompany")
                m_strTTCmdApplyToAll = ""

                m_strIsApplyToAll = "none"
                m_strIsUseDefaultCheckBox = "none"

                ' Load the Profile content for the Current Survey
                LoadProfile()

        End Select
    End Sub

#End Region

#Region "Local Private Functions"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     Load profiles content for the current used Survey in an XML file
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Sub LoadProfile()
        ' The XML is built by string concatenation; with no matching profiles the file holds only
        ' "<root></root>".
        Dim sBuffer As String = "<root>"

        ' The factory returns profiles for the survey and user, but the loop below keeps only
        ' those whose CreatedBy equals the current user's Id.
        Dim iEnu As System.Collections.Generic.IEnumerator(Of IProfileQuestions) = ProfileQuestionsFactory.GetCollection(m_MySurvey.Id, m_MyUser).GetEnumerator
        While iEnu.MoveNext
            With iEnu.Current
                If .CreatedBy = m_MyUser.Id Then
                    ' Each item records the id, the HTML-encoded name as "c", the ApplyTo value as
                    ' "al" and the creator as "uid".
                    sBuffer &= "<item id=""" & .Id & """ c=""" & HtmlEncode(.Name) & """ al=""" & .ApplyTo & """ uid=""" & .CreatedBy & """/>"
                End If
            End With
        End While
        sBuffer &= "</root>"
        ' The XML goes into a temporary file written with getEncoding, and the page gets the URL
        ' of that file rather than the XML itself.
        Dim sFileName As String = AppContext.GetTempFile(".xml")
        Dim sw As New StreamWriter(sFileName, False, getEncoding)
        sw.Write(sBuffer)
        sw.Close()
        m_strFileName = "../.." & AppContext.GetPathAsUrl(sFileName)

    End Sub

#End Region

End Class
