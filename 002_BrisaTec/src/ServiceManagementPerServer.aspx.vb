''' <summary>
''' Calls WriteXmlsOfServers(False) on each load and, only when it returns more than 1, marks the
''' server list visible and sets m_strXmlDir to a relative URL of the temp directory's srvList
''' folder, while always recording the current server's Id.
''' </summary>
Public Class ServiceManagementPerServer
    Inherits System.Web.UI.Page
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()
    Protected m_strIsServerVisible As String = "false"
    Protected m_strXmlDir As String = String.Empty
    Protected m_nCurrentServerId As Integer = 0

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If WriteXmlsOfServers(False) > 1 Then
            m_strIsServerVisible = "true"
            m_strXmlDir = "../../../../" & SyvonixCommon.AppContext.GetPathAsUrl(SyvonixCommon.AppContext.GetTempDirectory & "srvList\")
        End If
        m_nCurrentServerId = SyvonixExchange.ServerFactory.GetCurrentServer.Id
    End Sub


End Class
