''' <summary>
''' Builds, on page load, HTML select options for every survey except the one open in the
''' application context, so the page can offer them as import sources. The baseline gets a
''' translated title first. Each option uses the survey id as value and the HTML-encoded name as
''' text, with none preselected.
''' </summary>
Public Class ImportFromSurvey
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation

    'Operation
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

    'External list
    Protected SourceSurveyList As String = String.Empty

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents MyBaseline As VBaseline

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Set Baseline
        MyBaseline.Title = m_MyTranslation.GetValue("mnuImportFromSurvey")


        'Retrieve all surveys and the current one
        Dim MyColl As SyvonixSurvey.ISurveyCollection = SyvonixSurvey.SurveyFactory.GetCollection()
        Dim CurrSurvey As SyvonixSurvey.ISurvey = SyvonixCommon.AppContext.GetSurvey()

        'Search surveys not included in the current one
        With MyColl
            Dim oSurvey As SyvonixSurvey.ISurvey
            For Each oSurvey In MyColl
                ' Needs a survey open in the context, since its Id is read for every comparison.
                If (oSurvey.Id <> CurrSurvey.Id) Then
                    SourceSurveyList &= csFormatting.GetSelectOption(oSurvey.Id, HttpUtility.HtmlEncode(oSurvey.Name), False, "")
                End If
            Next
        End With
    End Sub
End Class
