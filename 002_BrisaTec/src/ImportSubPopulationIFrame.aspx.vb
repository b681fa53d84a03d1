''' <summary>
''' Imports the sub-populations selected on the import page into a target survey for a given user.
''' It runs only when SurveyId and arrIds are both non-empty. After the level and count checks, it
''' opens the target survey and loads each id from the survey file. It renames and saves each one,
''' then reopens the previous survey. The outcome reaches the markup through m_nActionId, m_nErrorId
''' (-1 on failure) and m_strErrorDescription.
''' </summary>
Public Class ImportSubPopulationIFrame
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' 1 once an import was attempted; 0 when the page loaded without both parameters.
    ''' </summary>
    Protected m_nActionId As Integer = 0
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = ""
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()

    'Operation
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance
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
        If Request.Params("SurveyId") <> "" And Request.Params("arrIds") <> "" Then
            '*** Upload ***/
            m_nActionId = 1
            Me.ImportSubPopulation()
        End If
    End Sub

    Private Sub ImportSubPopulation()
        '*** User right control ***/
        'Retrieve user to analyze
        Dim UserToAnalyze As New SyvonixUsers.User(CInt(Request.Params("nUserId")))
        Dim UserRight As New SyvonixUsers.Right(UserToAnalyze.RightId)
        Dim nApplyTo As Integer = Request.Params("ApplyTo")
        ' A SubPopulation level of 2 with ApplyTo 3 stops here with error -1. ApplyTo 2 or lower
        ' continues.
        If UserRight.Analyse("SubPopulation").Level < nApplyTo Then
            m_strErrorDescription = m_MyTranslation.GetValue("MsgAlertIncompatibleSaveLevel")
            m_nErrorId = -1
            Exit Sub
        End If


        '*** retrieve object ***/
        Dim Srv As SyvonixSurvey.ISurvey = SyvonixSurvey.SurveyFactory.GetSurvey(CInt(Request.Params("SurveyId")))

        'check if user can add sub population before saving data in  
        If CheckMaxSubPopulation(UserRight, Srv.Id, UserToAnalyze.Id) Then
            'save current survey
            Dim CurrSurvey As SyvonixSurvey.ISurvey = SyvonixCommon.AppContext.GetSurvey()

            'open survey for data of import
            SyvonixCommon.AppContext.OpenSurvey(Srv.Id)

            'arrays of values
            Dim arrValues As String() = Request.Params("arrIds").Split(";"c)
            Dim arrTitles As String() = Request.Params("arrNames").Split(";"c)

            'General var
            Dim nIndex As Integer = 0
            Dim nCountFailed As Integer = 0
            Dim nCountSuccess As Integer = 0
            Dim strMsg As String = String.Empty

            'Adding sub population. If a sub population already exist with same values and questions (q1=min, q2=max, q3=mean, q4=mode)
            For nIndex = 0 To arrValues.Length - 1
                If arrValues(nIndex) <> String.Empty Then
                    Dim oSubPopulation As SyvonixSurvey.ISubPopulation = SyvonixSurvey.SubPopulationFactory.GetSubPopulationFromSurveyFile(Srv.Id, CInt(arrValues(nIndex)))
                    ' Nothing means the id was not found in the survey file, which counts as a
                    ' failure.
                    If IsNothing(oSubPopulation) Then
                        strMsg &= HttpUtility.HtmlEncode(Trim(arrTitles(nIndex))) & " ~ " & m_MyTranslation.GetValue("lblSPNonImport") & "-<br>"
                        nCountFailed += 1
                    Else
                        oSubPopulation.Name = Trim(arrTitles(nIndex))
                        oSubPopulation.ApplyTo = nApplyTo
                        If oSubPopulation.Save(UserToAnalyze) Then
                            nCountSuccess += 1
                            strMsg &= HttpUtility.HtmlEncode(oSubPopulation.Name) & "  ~ " & m_MyTranslation.GetValue("lblSPImport") & " -<br>"
                        Else
                            strMsg &= HttpUtility.HtmlEncode(oSubPopulation.Name) & "  ~ " & m_MyTranslation.GetValue("lblSPNonImport") & " -<br>"
                            nCountFailed += 1
                        End If
                    End If
                End If
            Next

            'information
            If nCountSuccess < nCountFailed Then
                m_strErrorDescription &= strMsg
                m_strErrorDescription &= "<br><br>" & m_MyTranslation.GetValue("MsgXSubPopulationImported").Replace("[q1]", nCountSuccess).Replace("[q2]", nCountFailed)
                m_nErrorId = -1
            End If

            'restore current survey
            If Not IsNothing(CurrSurvey) Then SyvonixCommon.AppContext.OpenSurvey(CurrSurvey.Id)
        End If
    End Sub

    ''' <summary>
    ''' Returns True for right id 1, or when the user's sub-population count for the survey is below
    ''' the SubPopulation MaxUnits. On the limit, it logs a warning and sets error -1 with the error
    ''' object's script message.
    ''' </summary>
    Private Function CheckMaxSubPopulation(ByVal MyRight As SyvonixUsers.Right, ByVal SurveyId As Integer, ByVal UserId As Integer) As Boolean
        'Check Right on save folder
        If MyRight.Id <> 1 Then 'Root == no restriction
            Dim MySQL As String = "SELECT SurveyId, UserId, Count(UserId) AS CountOfSubPop " & _
                " FROM AV_Survey_SubPopulations " & _
                " GROUP BY SurveyId, UserId " & _
                " HAVING (SurveyId=" & SurveyId & " AND UserId=" & UserId & ");"
            Dim drTmp As IDataReader = SyvonixDAL.QueryFactory.GetQuery.GetReader(MySQL)
            Dim nCountSubPopulation As Integer = 0
            ' A missing reader or no matching group leaves the count at 0.
            If Not IsNothing(drTmp) Then
                If drTmp.Read Then nCountSubPopulation = drTmp("CountOfSubPop")
                drTmp.Close()
            End If

            If nCountSubPopulation < MyRight.Analyse("SubPopulation").MaxUnits Then
                Return True
            Else
                Dim MyError As New csError(BrisaTec.csError.eCustomError.eRightError_MAX_SUBPOPULATION_SAVE_REACHED, "BrisaTec.csSurveySubPopulation.Save()", "Max allowed subpopulation is reached")
                MyError.TreatError(BrisaTec.csLog.eType.Warnings)
                m_strErrorDescription = MyError.MessageForJS
                m_nErrorId = -1
            End If
        Else
            Return True
        End If
    End Function
End Class
