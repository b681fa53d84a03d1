Imports SyvonixDAL
Imports System
Imports System.Text.RegularExpressions

Partial Public Class ImportFromSurveyIFrame
    Inherits System.Web.UI.Page

#Region " Private properties "
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()
    Protected m_nSourceSurveyId As Integer = 0
    Protected m_nAction As eAction = eAction.Load
    Protected m_nDataType As eDataType = eDataType.SubPopulation
    Protected m_strDataList As String = String.Empty
    Protected m_strReportLink As String = String.Empty
    Protected m_strResults As String = String.Empty
#End Region

#Region " Page "

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Request.HttpMethod = "POST" And Not String.IsNullOrEmpty(Request.Params("action")) Then
            ' VB converts the posted text to eAction through its integer value, so the "action"
            ' parameter must be numeric text: "1" selects Save and "0" selects Load.
            m_nAction = CType(Request.Params("action"), eAction)
        End If

        ' The survey id can come from the query string or from the posted form, because
        ' Request.Params merges both sources.
        m_nSourceSurveyId = CInt(Request.Params("surveyid"))
        ' As with the action, the posted value is numeric: "1" is SubPopulation, "2" is
        ' CalculatedQuestion and "3" is Portfolio.
        m_nDataType = CType(Request.Params("datatype"), eDataType)

        If m_nSourceSurveyId > 0 Then
            ' Saving runs before loading, so one POST both copies the selected items and rebuilds
            ' the checkbox list for the same source survey.
            If m_nAction = eAction.Save Then
                SaveData()
            End If

            LoadData()
        End If

    End Sub

    ''' <summary>
    ''' Builds m_strDataList as one HTML table row per item of the chosen type in the source survey,
    ''' filtered by the current user.
    ''' </summary>
    Private Sub LoadData()
        Dim user As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser()
        Dim survey As SyvonixSurvey.ISurvey = SyvonixSurvey.SurveyFactory.GetSurvey(m_nSourceSurveyId)

        Select Case m_nDataType
            Case eDataType.SubPopulation
                Dim collection As SyvonixSurvey.ISubPopulationCollection = SyvonixSurvey.SubPopulationFactory.GetCollection(survey.Id, user, False)
                For Each subpopulation As SyvonixSurvey.ISubPopulation In collection

                    ' Subpopulations whose Id is -1 get no checkbox.
                    If subpopulation.Id <> -1 Then
                        m_strDataList &= DataToCheckbox(subpopulation)
                    End If

                Next
            Case eDataType.CalculatedQuestion
                Dim calculatedQs As SyvonixSurvey.ICalculatedQuestionCollection = SyvonixSurvey.CalculatedQuestionFactory.GetCollection(survey.Id, user)
                For Each calculatedQ As SyvonixSurvey.ICalculatedQuestion In calculatedQs
                    m_strDataList &= DataToCheckbox(calculatedQ)
                Next
            Case eDataType.Portfolio
                Dim portfollios As Analysis.UserData.IPortfolioCollection = Analysis.UserData.PortfolioFactory.GetCollection(survey.Id, user)
                For Each portfolio As Analysis.UserData.IPortfolio In portfollios
                    m_strDataList &= DataToCheckbox(portfolio)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' The checkbox name "chk" plus the item Id is the only link to GetIds on the next POST. For
    ''' example, Id 42 gives "chk42", which GetIds turns back into 42. The name is HTML-encoded
    ''' before it goes into the label.
    ''' </summary>
    Private Function DataToCheckbox(ByVal Data As IDbObject) As String

        Return String.Format("<tr><td><input type=""checkbox"" id=""chk{0}"" name=""chk{0}"" /><label for=""chk{0}"" class=""WinFormCaption"">{1}</label></td></tr>", Data.Id, Server.HtmlEncode(Data.Name))

    End Function

    ''' <summary>
    ''' Copies each checked item from the source survey into the survey in the current context. All
    ''' copies write to one shared report, whose file path becomes m_strReportLink.
    ''' </summary>
    Private Sub SaveData()
        Dim user As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser()
        Dim survey As SyvonixSurvey.ISurvey = SyvonixSurvey.SurveyFactory.GetSurvey(m_nSourceSurveyId)
        Dim targetSurvey As SyvonixSurvey.ISurvey = SyvonixCommon.AppContext.GetSurvey
        Dim adaptor As SyvonixScripting.ISyvonixScriptAdapator = SyvonixScripting.SyvonixScriptAdaptorFactory.GetAdaptor(survey, targetSurvey)
        Dim report As Analysis.UserData.IPortfolioReport = Analysis.UserData.PortfolioFactory.GetPorfolioReport()
        Dim Ids As ArrayList = GetIds()
        m_strResults = String.Empty

        Select Case m_nDataType
            Case eDataType.SubPopulation
                For Each id As Integer In Ids
                    Dim subpopulation As SyvonixSurvey.ISubPopulation = SyvonixSurvey.SubPopulationFactory.GetSubPopulation(id, False).CopyTo(adaptor, report)

                    ' Only copies that come back non-null with a positive Id are listed. Failed
                    ' copies are left out of m_strResults without any message.
                    If Not IsNothing(subpopulation) AndAlso subpopulation.Id > 0 Then
                        If m_strResults <> String.Empty Then
                            m_strResults &= ", "
                        End If

                        ' The results build up as comma-separated object literals, for example
                        ' "{id : 5, name: 'A'}, {id : 6, name: 'B'}". Names are
                        ' JavaScript-string-encoded so they can sit inside the single quotes.
                        m_strResults &= "{" & String.Format("id : {0}, name: '{1}'", subpopulation.Id, HttpUtility.JavaScriptStringEncode(subpopulation.Name)) & "}"
                    End If
                Next
            Case eDataType.CalculatedQuestion
                For Each id As Integer In Ids
                    Dim calculatedQ As SyvonixSurvey.ICalculatedQuestion = SyvonixSurvey.CalculatedQuestionFactory.GetCalculatedQuestion(id, False).CopyTo(adaptor, report)

                    If Not IsNothing(calculatedQ) AndAlso calculatedQ.Id > 0 Then
                        If m_strResults <> String.Empty Then
                            m_strResults &= ", "
                        End If

                        m_strResults &= "{" & String.Format("id : {0}, name: '{1}'", calculatedQ.Id, HttpUtility.JavaScriptStringEncode(calculatedQ.Name)) & "}"
                    End If
                Next
            Case eDataType.Portfolio
                ' Only portfolio copies need the equivalence map between the source and target
                ' surveys. It is built once and reused for every selected id.
                Dim map As SyvonixSurvey.ISurveysEquivalenceMap = SyvonixSurvey.SurveyFactory.GetEquivalenceMap(survey, targetSurvey)

                For Each id As Integer In Ids
                    Dim portfolio As Analysis.UserData.IPortfolio = Analysis.UserData.PortfolioFactory.GetPortfolio(id).CopyTo(adaptor, map, report)

                    If Not IsNothing(portfolio) AndAlso portfolio.Id > 0 Then
                        If m_strResults <> String.Empty Then
                            m_strResults &= ", "
                        End If

                        m_strResults &= "{" & String.Format("id : {0}, name: '{1}'", portfolio.Id, HttpUtility.JavaScriptStringEncode(portfolio.Name)) & "}"
                    End If
                Next
        End Select

        ' The report's file path is turned into a URL and prefixed with two parent-directory
        ' steps, so the link resolves relative to this page's folder.
        m_strReportLink = "../../" & SyvonixCommon.AppContext.GetPathAsUrl(report.FilePath)
    End Sub
#End Region

#Region " Private methods "
    ''' <summary>
    ''' Browsers post a checkbox only when it is checked, so these keys hold only the user's
    ''' selections. Note that Request.Params also includes the query string, cookies and server
    ''' variables.
    ''' </summary>
    Private Function GetIds() As ArrayList
        Dim Ids As New ArrayList
        Dim r As New Regex("chk(\d+)")

        For Each key As String In Request.Params.Keys
            If r.IsMatch(key) Then
                ' Replace keeps only the captured digits, so a key of "chk17" yields 17.
                Ids.Add(CInt(r.Replace(key, "$1")))
            End If
        Next

        Return Ids
    End Function

#End Region

#Region " Enumerations "
    Enum eAction
        Load
        Save
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so the posted datatype values run from 1 to 3.
    ''' </summary>
    Enum eDataType
        SubPopulation = 1
        CalculatedQuestion
        Portfolio
    End Enum
#End Region
End Class
