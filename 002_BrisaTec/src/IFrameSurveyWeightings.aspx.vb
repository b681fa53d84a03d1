Imports SyvonixSurvey
Imports SyvonixDAL
Imports System.Text
Imports BrisaTec.csReportEvent

''' <summary>
''' Summary description for IFrameSurveyWeightings.
''' </summary>
Public Class IFrameSurveyWeightings
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()
    Protected m_strContextualMenu As String = String.Empty
    Protected m_nSurveyId As Integer = 0
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    ''' <summary>
    ''' Starts as eNone. Only a POST with a non-empty Action changes it, and only eDeleteWeighting
    ''' triggers work.
    ''' </summary>
    Protected m_nActionId As eAction = eAction.eNone
    Protected m_strXmlFileName As String = String.Empty
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance()

    ''' <summary>
    ''' Values are explicit because Page_Load casts the posted integer straight to this enum. An
    ''' undefined number such as 5 casts without error and simply matches no case.
    ''' </summary>
    Public Enum eAction
        eNone = 0
        eDeleteWeighting = 1
    End Enum

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        m_strContextualMenu = "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        GetContextualMenu()

        ' "And" evaluates both operands. After the check, CInt converts the posted text, so "1"
        ' becomes eDeleteWeighting, while non-numeric text would throw.
        If Request.HttpMethod = "POST" And Request.Params("Action") <> String.Empty Then
            m_nActionId = CType(CInt(Request.Params("Action")), eAction)
        End If

        Select Case m_nActionId
            Case eAction.eDeleteWeighting
                DeleteWeighting()
        End Select

        ' The list is rebuilt on every request, after any delete, so the client sees the result.
        LoadWeightingList()

    End Sub

    ''' <summary>
    ''' m_nSurveyId is assigned here rather than in Page_Load, which is why DeleteWeighting reads
    ''' SurveyId from the request itself.
    ''' </summary>
    Private Sub LoadWeightingList()

        Dim l_strFile As String = SyvonixCommon.AppContext.GetTempFile(".xml")
        m_strXmlFileName = "../../../.." & SyvonixCommon.AppContext.GetPathAsUrl(l_strFile)
        Dim l_MyStream As New IO.StreamWriter(l_strFile, False, System.Text.Encoding.UTF8)
        ' The Finally block closes the file even if loading the survey id or enumerating the
        ' weightings throws.
        Try
            l_MyStream.WriteLine("<ROOT>")

            m_nSurveyId = CInt(Request.Params("SurveyId"))

            Dim l_Enum As System.Collections.Generic.IEnumerator(Of IWeighting) = CType(WeightingFactory.GetCollection(m_nSurveyId), SyvonixCommon.IBasicList(Of IWeighting)).GetEnumerator()
            While l_Enum.MoveNext

                Dim l_Weighting As IWeighting = l_Enum.Current
                ' Weightings whose Id is -1 are left out of the XML list.
                If CType(l_Weighting, IDbObject).Id <> -1 Then
                    Dim l_node As String = GetXmlNodeListAsString(CStr(CType(l_Weighting, IDbObject).Id),
                                        CType(l_Weighting, IDbObject).Name, "0", String.Empty)
                    ' WriteLine puts each weighting node on its own line between the ROOT tags.
                    l_MyStream.WriteLine(l_node)
                    l_Weighting = Nothing
                End If
            End While

            l_MyStream.WriteLine("</ROOT>")
        Finally
            l_MyStream.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the weighting named by WeightingId and records a DeleteWeighting report event
    ''' afterwards, whether or not Delete succeeded. A failure fills m_nErrorId and
    ''' m_strErrorDescription in the same way as the package page.
    ''' </summary>
    Public Sub DeleteWeighting()

        Dim l_nWeightingId As Integer = CInt(Request.Params("WeightingId"))

        Dim l_MyWeighting As IWeighting = WeightingFactory.GetWeighting(l_nWeightingId)
        If Not CType(l_MyWeighting, IDbObject).Delete() Then
            m_nErrorId = -1
            m_strErrorDescription = "Unknown error"
            If Not IsNothing(CType(l_MyWeighting, SyvonixCommon.IExceptionnable).LastException) Then
                m_strErrorDescription = CType(l_MyWeighting, SyvonixCommon.IExceptionnable).LastException.Message
            End If
        End If

        TraceInReport(eEventType.DeleteWeighting,
                        CInt(Request.Params("SurveyId")),
                        l_nWeightingId,
                        0,
                        0)

    End Sub

    ''' <summary>
    ''' Follows the same add-then-lookup pattern as the package page. This menu offers import,
    ''' delete and reload, whose client actions are "ImportWeighting", "Delete" and "ReloadPage".
    ''' </summary>
    Private Sub GetContextualMenu()

        Dim l_MyJSMenuRoot As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")
        l_MyJSMenuRoot.MenuBarName = "MyContextMenu"

        l_MyJSMenuRoot.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuImportWeighting", m_MyTranslation.Item("mnuImportWeighting")))
        l_MyJSMenuRoot("mnuImportWeighting").IconSrc = "../../../../Styles/Images/Icon16x/Weighting.png"
        l_MyJSMenuRoot("mnuImportWeighting").Action = "ImportWeighting"

        l_MyJSMenuRoot.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDelete", m_MyTranslation.Item("mnuRemove")))
        l_MyJSMenuRoot("mnuDelete").IconSrc = "../../../../Styles/Images/Icon16x/Delete.png"
        l_MyJSMenuRoot("mnuDelete").Action = "Delete"

        l_MyJSMenuRoot.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, String.Empty, String.Empty))

        l_MyJSMenuRoot.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuReloadXml", m_MyTranslation.Item("mnuReloadList")))
        l_MyJSMenuRoot("mnuReloadXml").IconSrc = "../../../../Styles/Images/Icon16x/Refresh.png"
        l_MyJSMenuRoot("mnuReloadXml").Action = "ReloadPage"

        m_strContextualMenu &= l_MyJSMenuRoot.GetJSMenu(False)

    End Sub

End Class
