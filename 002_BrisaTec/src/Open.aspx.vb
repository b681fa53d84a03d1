Imports System.Text
Imports System.Xml.XPath
Imports SyvonixSurvey

Partial Class Open
    Inherits System.Web.UI.Page

#Region " Fields "
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
    Protected m_nOpenMode As eOpenMode = eOpenMode.eOpenSurvey
    Protected m_strIconAdminOnly As String = "QesFile.png"
    Protected m_strIconDisabled As String = "QesFile.png"
    Protected m_strXmlFlow As String = String.Empty
    Private m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser()
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Enum eOpenMode
        eOpenSurvey = 0
        eAddSurveyInGroup
    End Enum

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
    ''' Page load event.
    ''' </summary>
    ''' <param name="sender">Sender object.</param>
    ''' <param name="e">The event args</param>
    ''' <remarks></remarks>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim SurveySettings As ISurveySettingsCollection = Nothing
        m_nOpenMode = CType(Request.Params("OpenMode"), eOpenMode)

        If m_nOpenMode = eOpenMode.eOpenSurvey Then
            m_strIconAdminOnly = "QesFileAdminOnly.png"
            SurveySettings = SurveySettingsFactory.GetCollection(SyvonixCommon.AppContext.GetUser)
            m_strXmlFlow = SurveySettings.ToXml()
        Else
            Dim strXml As New StringBuilder
            Dim nRootId As Integer = 0

            m_strIconDisabled = "QesFileDisabled.png"
            Dim SurveysEnum As IEnumerator(Of ISurvey) = SurveyFactory.GetCollection().GetEnumerator
            strXml.Append("<root>")
            While SurveysEnum.MoveNext
                With SurveysEnum.Current
                    strXml.Append(mdUsefull.GetXmlNodeListAsString(.Id, SyvonixCommon.Converter.HTMLEncode(.Name), nRootId.ToString, " d=""" & SyvonixCommon.Converter.HTMLEncode(.Description) & """"))
                End With
            End While
            strXml.Append("</root>")
            m_strXmlFlow = strXml.ToString
        End If
        m_strXmlFlow = HttpUtility.JavaScriptStringEncode(m_strXmlFlow)
    End Sub
#End Region

End Class
