Imports System.Web.UI

Partial Class CommonDialogAsynch
    Inherits System.Web.UI.Page


#Region " Fields "
    Protected m_nAction As eAction = eAction.eNone
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = ""
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()
    Private m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser()
#End Region

#Region " Private "
    ''' <summary>
    ''' Initialize the controls in the current page.
    ''' </summary>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Initializes the current page.
    ''' </summary>
    ''' <param name="sender">Sender object.</param>
    ''' <param name="e">The event args</param>
    ''' <remarks></remarks>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Cet appel de méthode est requis par le concepteur Web Form
        'Ne le modifiez pas à l'aide de l'éditeur de code.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Tests the "Action" parameter in the HTML query and performs the requested action.
    ''' </summary>
    ''' <param name="sender">Sender object.</param>
    ''' <param name="e">The event args</param>
    ''' <remarks></remarks>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Request.HttpMethod = "POST" And Request.Params("ActionId") <> "" Then
            m_nAction = CType(Request.Params("ActionId"), eAction)
        End If

        Select Case m_nAction
            Case eAction.eSaveProfile
                SaveProfile()
        End Select
    End Sub

#Region " Save a profile "
    Private Sub SaveProfile()
        Dim nProfileId As Integer = CType(Request.Params("Value1"), Integer)
        Dim strProfileName As String = Request.Params("Value2")
        Dim index As Integer = CType(Request.Params("Value3"), Integer)
        Dim nApplyTo As Integer = CType(Request.Params("Value4"), Integer)
        Dim nSurveyId As Integer = CType(Request.Params("SurveyId"), Integer)
        Dim ProfileBuilder As Analysis.UserData.IProfileQuestions = Nothing
        If nProfileId = 0 Then
            ProfileBuilder = Analysis.UserData.ProfileQuestionsFactory.GetProfile()
        Else
            ProfileBuilder = Analysis.UserData.ProfileQuestionsFactory.GetProfile(nProfileId)
        End If
        ProfileBuilder.Name = strProfileName
        ProfileBuilder.SurveyId = nSurveyId
        ProfileBuilder.ApplyTo = nApplyTo
        If ProfileBuilder.Save(GetTreeByIndex(index)) Then
            TraceInReport(csReportEvent.eEventType.SaveProfile, nSurveyId, ProfileBuilder.Id, 0, 0)
            m_strErrorDescription = String.Empty
        Else
            m_nErrorId = -1
            m_strErrorDescription = "Unknown error"
            If Not IsNothing(ProfileBuilder.LastException) Then
                m_strErrorDescription = ProfileBuilder.LastException.Message
            End If
        End If
    End Sub

    Private Function GetTreeByIndex(ByVal Index As Integer) As SyvonixSurvey.IQuestionCollection
        If Index = 1 Then
            Return SyvonixCommon.WebCache.GetValue("TvwRow")
        ElseIf Index = 2 Then
            Return SyvonixCommon.WebCache.GetValue("TvwCol")
        ElseIf Index = 3 Then
            Return SyvonixCommon.WebCache.GetValue("TvwEdge")
        Else
            Return Nothing
        End If
    End Function
#End Region
#End Region

#Region " Enumerations"
    Enum eAction
        eNone = -1
        eSaveProfile
    End Enum
#End Region

End Class
