Imports SyvonixCommon
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports SyvonixDAL
Imports SyvonixExchange
Imports SyvonixSurvey

''' <summary>
''' Starts generating a survey's structure and gives the page the location of its state file.
''' Page_Load loads the survey from sId and deletes any existing State.xml under
''' SurveyResources\&lt;survey name&gt;\, but only when that path stays inside the resources folder.
''' It exposes the file's relative URL in m_strXmlPath, then asks the remote data-gatherer service
''' to run GenerateSurveyStructure for the survey id. Finally it logs a trace and records a report
''' event.
''' </summary>
Public Class SurveyGenerationProgress
    Inherits System.Web.UI.Page

    Protected m_strSurveyName As String = String.Empty
    Protected m_strXmlPath As String = String.Empty
    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Private AppSettings As AppSettings = AppSettings.GetInstance
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim mySurvey As ISurvey = SurveyFactory.GetSurvey(CInt(Request.Params("sId")))
        m_strSurveyName = mySurvey.Name


        Dim sResourcesFolder As String = AppSettings(AppSettings.eKey.SYVONIX_APP_PATH) & "SurveyResources\"
        Dim sPath As String = sResourcesFolder & m_strSurveyName & "\State.xml"

        If IsInsideFolder(sResourcesFolder, sPath) Then
            DeleteFile(sPath, True)
        End If
        m_strXmlPath = "../../../" & AppContext.GetPathAsUrl(sPath)
        Dim remote As IRemoteCall = RemoteFactory.GetRemoteCall(eRemoteService.AVDataGatherer)
        Dim oParams As New HashList
        oParams.Add("sryId", mySurvey.Id)
        remote.Call("GenerateSurveyStructure", oParams)
        csLog.Trace(csLog.eType.Infos, "Generate the structure of survey '" & m_strSurveyName & "'", "Generate the structure of survey '" & m_strSurveyName & "'", "SurveyGenerationProgress.aspx.vb")
        TraceInReport(csReportEvent.eEventType.GenerateXmlOfSurvey, mySurvey.Id)
    End Sub
End Class
