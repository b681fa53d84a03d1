Option Strict On
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Analysis.XTab
Imports Analysis.UserData

<CLSCompliant(False)> _
Public Class SelProfileResultIndex
    Inherits Page

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
    Protected m_strShowExportOptions As String = String.Empty
    Protected m_strShowSaveInPortfolio As String = String.Empty
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()
    ''' <summary>
    ''' Session key under which GetResults keeps the current session's one result set.
    ''' </summary>
    Public Const SESSION_RESULTS As String = "XTabResults"
    ''' <summary>
    ''' Reply format of the asynch mode: e is 0 on success or 1 on failure, and i echoes the page
    ''' index, e.g. &lt;r e="1" i="4"/&gt;.
    ''' </summary>
    Private Const RESPONSE_FORMAT As String = "<r e=""{0}"" i=""{1}""/>"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim InputKey As String = Request.Params("iKey")
        ' When "asynch" is set, the request only generates one page's outputs and returns the
        ' short XML reply.
        If Request.Params("asynch") <> String.Empty Then
            GeneratePage(InputKey)
            Exit Sub
        End If

        ResultsIndexCtrl.LoadResults(InputKey)

        Dim MyRight As SyvonixUsers.Right = SyvonixCommon.AppContext.GetRight
        Dim MyRightAnalyse As SyvonixUsers.RightItem = MyRight.Analyse.Item("Settings")

        ' These style strings show or hide the export and save-in-portfolio blocks; the portfolio
        ' block needs the right to be visible and its level to be above 0.
        m_strShowExportOptions = CStr(IIf(MyRightAnalyse.Item("SettingsExport").Visible, "display:block;", "display:none;"))
        m_strShowSaveInPortfolio = CStr(IIf(MyRight.Analyse.Item("Portfolio").Visible And CInt(MyRight.Analyse.Item("Portfolio").Level) > 0, "display:block;", "display:none;"))

    End Sub

    Private Sub GeneratePage(ByVal InputKey As String)
        Dim returnCode As Integer = 0
        Response.Clear()

        Dim results As IXTabResults = GetResults(InputKey)
        Dim pageIndex As Integer = CInt(Request.Params("pgIx"))

        ' Valid indexes run from 0 to Count - 1; with 4 results, pgIx 4 gives e="1" without
        ' generating anything.
        If pageIndex < 0 Or pageIndex >= results.Count Then
            returnCode = 1

        ElseIf results.Item(pageIndex).GenerateOutputs() Then
            returnCode = 0

        Else
            returnCode = 1
        End If

        Response.Write(String.Format(RESPONSE_FORMAT, returnCode, pageIndex))
        Response.End()
    End Sub

    <CLSCompliant(False)> _
    Public Shared Function GetResults(ByVal InputKey As String) As IXTabResults
        Dim results As IXTabResults = Nothing

        If Not IsNothing(HttpContext.Current.Session(SESSION_RESULTS)) Then
            results = CType(HttpContext.Current.Session(SESSION_RESULTS), IXTabResults)
            If results.InputKey <> InputKey Then results = Nothing
        End If

        If IsNothing(results) Then
            results = XTabFactory.GetResults(InputKey)
            HttpContext.Current.Session.Remove(SESSION_RESULTS)
            HttpContext.Current.Session.Add(SESSION_RESULTS, results)
        End If

        Return results
    End Function

End Class
