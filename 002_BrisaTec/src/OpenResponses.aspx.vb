''' <summary>
''' Lists the answers to an open or numeric survey question as generated HTML pages plus a zip file.
''' Page_Load loads the question by the "q" key, may add the sub-population from "sp" to the caption
''' and creates a fresh output directory. It hands these to an HTML generator together with the
''' template text. Success points the path fields at the first page and the zip; failure puts the
''' generator's last exception message in m_strErrorMessage.
''' </summary>
Public Class OpenResponses
    Inherits System.Web.UI.Page

    Protected WithEvents VBaselineProperties As VBaseline
    Protected m_MyTranslation As SyvonixCommon.Translation = AppContext.GetTranslation
    Protected m_strQuestionCaption As String = String.Empty
    Protected m_strErrorMessage As String = String.Empty
    Protected m_strOuputPath As String = String.Empty
    Protected m_strExcelPath As String = String.Empty
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        VBaselineProperties.Title = m_MyTranslation.Item("frmOpenResponses")

        ' Question
        Dim strQuestionKey As String = Request.Params("q")
        Dim objQn As SyvonixSurvey.IQuestion = SyvonixSurvey.QuestionFactory.GetQuestion()
        objQn.Key = strQuestionKey
        objQn.Refresh()
        m_strQuestionCaption = objQn.ShortCaption

        ' Check the type of question
        If objQn.Type <> SyvonixSurvey.eQuestionType.Open And objQn.Type <> SyvonixSurvey.eQuestionType.Numeric Then
            ' Other question types stop here with only the caption and this message set.
            m_strErrorMessage = "Incorrect question format"
            Exit Sub
        End If

        ' Retrieve the subpopulation
        Dim nSubPopId As Integer = Request.Params("sp")
        ' An sp of 0 becomes -1, which is passed to the generator and adds no sub-population line
        ' to the caption.
        If nSubPopId = 0 Then nSubPopId = -1

        If nSubPopId <> -1 Then
            Dim subPop As SyvonixSurvey.ISubPopulation = SyvonixSurvey.SubPopulationFactory.GetSubPopulation(nSubPopId, False)
            m_strQuestionCaption &= String.Concat("<br/><span style=""font-size:9pt;"">", m_MyTranslation.Item("lblSubPop"), ": ", HttpUtility.HtmlEncode(subPop.Name), "</span>")
        End If

        ' Retrieve the ouput directory
        Dim strOutputDirectory As String = GetOutputDirectory()

        ' Génération du tri
        Dim ResponsesGen As Analysis.OpenEnded.IOpenEndedGenerator = Analysis.OpenEnded.OpenEndedGeneratorFactory.GetHTMLGenerator(objQn, nSubPopId, strOutputDirectory, 50, GetHTMLTemplate)

        If ResponsesGen.Generate() Then
            ' The zip sits in the same output directory, named after the question's cleaned
            ' shortcut; both paths get a ../../../ prefix.
            m_strOuputPath = "../../../" & AppContext.GetPathAsUrl(strOutputDirectory) & "/o0.htm"
            m_strExcelPath = strOutputDirectory & "\" & SyvonixCommon.FileIO.CleanFileName(objQn.Shortcut) & ".zip"
            m_strExcelPath = "../../../" & AppContext.GetPathAsUrl(m_strExcelPath)

            ' [q1] in the translated text is replaced by the generator's response count.
            m_strQuestionCaption &= String.Concat("<br/><span style=""font-size:9pt;"">", m_MyTranslation.Item("MsgInterviewsInNumVar").Replace("[q1]", ResponsesGen.ResponseCount), "</span>")
        Else
            m_strErrorMessage = ResponsesGen.LastException.Message
        End If
    End Sub

    ''' <summary>
    ''' Retreives the content of the HTML templates
    ''' </summary>
    Private Function GetHTMLTemplate() As String
        Dim strFilePath As String = String.Empty
        Dim strPageTemplate As String = String.Empty
        Dim FileReader As System.IO.StreamReader

        ' Charge le template de la page
        strFilePath = String.Concat(AppContext.ApplicationPath, "\Pages\Analyse\OpenResponses\", "OpenEndedResponsesTemplate.htm")
        FileReader = New System.IO.StreamReader(strFilePath)
        strPageTemplate = FileReader.ReadToEnd
        FileReader.Close()

        Return strPageTemplate
    End Function

    ''' <summary>
    ''' Create a directory where the results of the sort by value will be stored
    ''' </summary>
    Private Function GetOutputDirectory() As String
        ' Random.Next(1000, 9999) yields 1000 to 9998; names are drawn until the temp path does
        ' not exist, then a trailing backslash is added before creating it.
        Dim objRandom As New System.Random()

        Dim strTempDir As String = AppContext.GetTempDirectory()
        Dim strOuput As String = strTempDir & CStr(objRandom.Next(1000, 9999))
        While (IO.Directory.Exists(strOuput))
            strOuput = strTempDir & CStr(objRandom.Next(1000, 9999))
        End While
        strOuput &= "\"
        IO.Directory.CreateDirectory(strOuput)

        Return strOuput
    End Function
End Class
