''' <summary>
''' Serves two roles. With a non-empty asynch parameter, it answers a background request with a
''' user's portfolio rights level wrapped as &lt;r&gt;level&lt;/r&gt; and ends the response.
''' Otherwise it renders the import page, setting the translated title and reading SurveyId into
''' m_nSurveyId for the markup.
''' </summary>
Public Class ImportPortfolio
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
    Protected WithEvents MyBaseline As VBaseline
    Protected WithEvents UsrSelection As UserSelection


    Protected m_nSurveyId As Integer = 0

    'Operation
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Request.Params("asynch") <> String.Empty Then
            GetLevel()
        Else
            'Set Baseline
            MyBaseline.Title = m_MyTranslation.GetValue("frmImportPortfolio")

            '*** Retrieve parameters ***/
            'SurveyId
            m_nSurveyId = Request.Params("SurveyId")
        End If
    End Sub


    ''' <summary>
    ''' Clears any buffered output so the reply holds only the fragment. The level stays 0 when the
    ''' user's Portfolio right item is not visible, so callers read 0 as no access. A visible item
    ''' at level 3 writes &lt;r&gt;3&lt;/r&gt;.
    ''' </summary>
    Private Sub GetLevel()
        Response.Clear()

        'Retrieve user to analyze
        Dim UserToAnalyze As New SyvonixUsers.User(CInt(Request.Params("usr")))
        Dim UserRight As New SyvonixUsers.Right(UserToAnalyze.RightId)
        Dim FolderRight As SyvonixUsers.RightItem = UserRight.Analyse("Portfolio")
        Dim rLevel As Integer = 0
        If FolderRight.Visible Then
            rLevel = FolderRight.Level
        End If

        'Return new level
        Response.Write("<r>" & rLevel & "</r>")
        Response.End()
    End Sub

End Class
