''' <summary>
''' Handles a posted portfolio upload. It saves the uploaded XML to a temp file and checks the
''' target user's Portfolio level and portfolio count. It then switches the context to the target
''' survey, converts the XML into a portfolio and saves it with its items. SaveContext captures the
''' previous survey before the switch, and RestoreContext reopens it on every exit after the switch.
''' Results reach the markup through m_strErrorMessage and m_strReport.
''' </summary>
Public Class ImportPortfolioIFrame
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents MyPortfolio As System.Web.UI.HtmlControls.HtmlInputFile

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
    ''' <summary>
    ''' Set to 1 only on postback, telling the markup an upload was attempted.
    ''' </summary>
    Protected m_nAction As Integer = 0

    Protected m_strErrorMessage As String = String.Empty
    Protected m_strReport As String = String.Empty

    'Operation
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

    'data in form
    Private m_SurveyInContext As SyvonixSurvey.ISurvey = Nothing


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If IsPostBack Then
            '*** Upload action ***/
            m_nAction = 1
            Me.ImportPortfolio()
        End If
    End Sub


    Private Sub ImportPortfolio()
        Dim nUserId As Integer = CInt(Request.Params("userId"))
        Dim nLevelId As Integer = CInt(Request.Params("levelId"))
        Dim nSurveyId As Integer = CInt(Request.Params("surveyId"))

        Dim strPortfolioName As String = Request.Params("txtName")

        'save file
        Dim strTempFile As String = SyvonixCommon.AppContext.GetTempFile(".xml")
        Dim bSaved As Boolean = SyvonixCommon.FileIO.SaveUploadedFile(MyPortfolio, strTempFile)
        If Not (bSaved) Then
            m_strErrorMessage = m_MyTranslation.GetValue("err-21015")
            Exit Sub
        End If

        '*** Check user right ***/
        Dim usr As New SyvonixUsers.User(nUserId)
        Dim MyRight As New SyvonixUsers.Right(usr.RightId)
        ' Levels are compared numerically. A Portfolio level of 2 rejects levelId 3 but accepts 2
        ' or lower.
        If MyRight.Analyse("Portfolio").Level < nLevelId Then
            m_strErrorMessage = m_MyTranslation.GetValue("MsgAlertIncompatibleSaveLevel")
            Exit Sub
        End If

        'check if user can add portfolio before saving data 
        Dim Srv As SyvonixSurvey.ISurvey = SyvonixSurvey.SurveyFactory.GetSurvey(nSurveyId)
        If CheckMaxPortfolio(MyRight, Srv.Id, usr.Id) Then
            ' Must run before OpenSurvey, otherwise the survey captured would already be the
            ' target and the original could not be restored.
            SaveContext()

            'open survey for data of import 
            SyvonixCommon.AppContext.OpenSurvey(Srv.Id)


            'load xml
            Dim MyValuesXml As New System.Xml.XmlDocument
            Try
                MyValuesXml.Load(strTempFile)
            Catch ex As Exception
                ' A malformed XML file stops here with the parser message, and the original survey
                ' is reopened first.
                m_strErrorMessage = ex.Message
                RestoreContext()
                Exit Sub
            End Try


            '################################ create result-file and import xml
            Dim PortfolioReportObject As Analysis.UserData.IPortfolioReport = Analysis.UserData.PortfolioFactory.GetPorfolioReport()

            'create context
            Dim Ctx As Analysis.XTab.IXTabDefinitionContext = _
            Analysis.XTab.XTabFactory.GetDefinitionContext( _
                Srv.Id, _
                usr.Id, _
                nLevelId _
           )

            Try
                Dim oPortfolio As Analysis.UserData.IPortfolio = Analysis.UserData.PortfolioFactory.GetPorfolioFromAnalyseXml(MyValuesXml, Ctx, PortfolioReportObject)
                oPortfolio.Name = strPortfolioName
                oPortfolio.ApplyTo = nLevelId
                ' Item saving is skipped when the portfolio save fails. Error text is set only
                ' when LastException is present.
                If Not oPortfolio.Save(usr) Then
                    If Not IsNothing(oPortfolio.LastException) Then
                        m_strErrorMessage = oPortfolio.LastException.Message
                    End If
                Else
                    'somes items can be deleted by offline update program of questionnaire, so if not exist, it write nothing in result
                    For Each PortfolioItem As Analysis.UserData.IPortfolioItem In oPortfolio.Items
                        ' Items take the id produced by the portfolio save, so they can only be
                        ' saved after it succeeds. Each failing item appends its message after a
                        ' <br/> and the loop continues.
                        PortfolioItem.PortfolioId = oPortfolio.Id
                        If Not PortfolioItem.Save(Ctx) Then m_strErrorMessage &= "<br/>" & PortfolioItem.LastException.Message
                    Next
                End If
                '###########################################

                m_strReport = "../../../" & SyvonixCommon.AppContext.GetPathAsUrl(PortfolioReportObject.FilePath)
            Finally
                RestoreContext()
            End Try
        End If

    End Sub

    Private Sub SaveContext()
        'save current survey for folder import
        m_SurveyInContext = SyvonixCommon.AppContext.GetSurvey()
    End Sub

    Private Sub RestoreContext()
        'restore context
        If Not IsNothing(m_SurveyInContext) Then
            SyvonixCommon.AppContext.OpenSurvey(m_SurveyInContext.Id)
        End If
    End Sub

    ''' <summary>
    ''' Returns True for right id 1, or when the user's folder count for the survey is below the
    ''' Portfolio MaxUnits. With MaxUnits 5, four folders pass and five fail. On the limit, it logs
    ''' a warning and sets m_strErrorMessage from the error object.
    ''' </summary>
    Private Function CheckMaxPortfolio(ByVal MyRight As SyvonixUsers.Right, ByVal SurveyId As Integer, ByVal UserId As Integer) As Boolean
        'Check Right on save folder
        If MyRight.Id <> 1 Then 'Root == no restriction
            Dim MySQL As String = "SELECT SurveyId, UserId, Count(UserId) AS CountOfPortfolio " & _
                " FROM AV_Folders " & _
                " GROUP BY SurveyId, UserId " & _
                " HAVING (SurveyId=" & SurveyId & " AND UserId=" & UserId & ");"
            Dim drTmp As IDataReader = SyvonixDAL.QueryFactory.GetQuery.GetReader(MySQL)
            Dim nCountPortfolio As Integer = 0
            ' A missing reader or no matching group leaves the count at 0.
            If Not IsNothing(drTmp) Then
                If drTmp.Read Then nCountPortfolio = drTmp("CountOfPortfolio")
                drTmp.Close()
            End If

            If nCountPortfolio < MyRight.Analyse("Portfolio").MaxUnits Then
                Return True
            Else
                Dim MyError As New csError(BrisaTec.csError.eCustomError.eRightError_MAX_FOLDER_SAVE_REACHED, "BrisaTec.ImportPortfolioIFrame.CheckMaxPortfolio()", "Max allowed portfolio is reached")
                MyError.TreatError(BrisaTec.csLog.eType.Warnings)
                m_strErrorMessage = MyError.MessageForJS
            End If
        Else
            Return True
        End If
    End Function
End Class
