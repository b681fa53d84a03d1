Imports SyvonixSurvey

Public Class IFrameSurveyCategories
    Inherits System.Web.UI.Page

    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()
    Protected m_nSurveyId As Integer = 0
    Protected m_strLatestPath As String = String.Empty
    Protected m_strXmlFileName As String = String.Empty
    Protected m_strContextualMenu As String = String.Empty
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    Protected m_nActionId As eAction = eAction.None
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance()

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '15/09/05 Header popup menu
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        GetContextualMenu()
        '/15/09/05

        m_nSurveyId = CInt(Request.Params("SurveyId"))
        ' An action runs only on a POST with a non-empty Action value; any other request keeps
        ' eAction.None, and the page just lists the categories.
        If (Request.HttpMethod = "POST" And Request.Params("Action") <> "") Then m_nActionId = CInt(Request.Params("Action"))
        ' At most one posted action runs, and the category list is rebuilt after it so the page
        ' shows the state the action left behind.
        Select Case m_nActionId
            Case eAction.Add
                AddCategory()
            Case eAction.Remove
                DeleteCategory()
            Case eAction.UpdateOrder
                SaveCategoryOrder()
        End Select

        LoadCategoryList()
    End Sub

    ''' <summary>
    ''' Writes the survey's data sources to a new temporary XML file under a ROOT element, one node
    ''' per source built from its Id and Name, and keeps that file's relative URL in
    ''' m_strXmlFileName for the page to load.
    ''' </summary>
    Private Sub LoadCategoryList()
        Dim sTempFileName As String = SyvonixCommon.AppContext.GetTempFile(".xml")
        ' The prefix climbs four folders so the URL resolves from this page's location, the same
        ' depth used for the style and icon paths.
        m_strXmlFileName = "../../../.." & SyvonixCommon.AppContext.GetPathAsUrl(sTempFileName)
        Using streamWriter As New System.IO.StreamWriter(sTempFileName, False, System.Text.Encoding.UTF8)
            streamWriter.WriteLine("<ROOT>")
            Dim DataSources As SyvonixCommon.IBasicList(Of SyvonixSurvey.ISurveyDataSource) = SurveyFactory.GetSurveyDataSources(m_nSurveyId)
            ' The loop starts at index 1, so the entry at index 0 is never written; a list with
            ' one entry or none yields an empty ROOT element.
            For nI As Integer = 1 To DataSources.Count - 1
                With DataSources(nI)
                    streamWriter.WriteLine(mdUsefull.GetXmlNodeListAsString(CStr(.Id), .Name, "0", ""))
                End With
            Next
            streamWriter.WriteLine("</ROOT>")
        End Using
    End Sub

    ''' <summary>
    ''' Joins the configured data folder with the posted relative sPath and adds the result as a
    ''' path data source; the folder check runs first, so nothing is added when the joined path lies
    ''' outside that folder.
    ''' </summary>
    Private Sub AddCategory()
        Dim MySurvey As SyvonixSurvey.ISurvey = SyvonixSurvey.SurveyFactory.GetSurvey(m_nSurveyId)
        Dim sPath As String = AppSettings.Item(SyvonixCommon.AppSettings.eKey.DS_DATA_PATH) & Request.Params("sPath")
        If Not IsInsideFolder(AppSettings.Item(SyvonixCommon.AppSettings.eKey.DS_DATA_PATH), sPath) Then
            m_nErrorId = -1
            ' A rejected path is reported with the generic unknown-error message only, with no
            ' details of the path.
            m_strErrorDescription = New csError(csError.eCustomError.eUNKNOWN).Message
            Return
        End If

        ' When the add succeeds it is traced, and the folder of the added file is kept in
        ' m_strLatestPath.
        If MySurvey.AddDataSource(sPath, eDataSourceType.Path) Then
            mdUsefull.TraceInReport(csReportEvent.eEventType.AddCategory, m_nSurveyId, 0, 0, 0)
            'Renseigner sPath
            Dim MyDirInfo As New System.IO.FileInfo(sPath)
            ' Backslashes are doubled and a trailing pair is added, e.g. D:\Data\x.qes becomes
            ' D:\\Data\\, the form a path needs inside a quoted script string.
            m_strLatestPath = MyDirInfo.Directory.FullName.Replace("\", "\\") & "\\"
        Else
            'Afficher le message d'erreur
            m_nErrorId = -1
            ' Failure details come from the survey's LastException after AddDataSource returns
            ' false.
            m_strErrorDescription = MySurvey.LastException.Message
        End If
    End Sub

    ''' <summary>
    ''' Removes the data source whose id is posted as CategoryId and, on success, traces the removal
    ''' with that id.
    ''' </summary>
    Private Sub DeleteCategory()
        Dim MySurvey As SyvonixSurvey.ISurvey = SyvonixSurvey.SurveyFactory.GetSurvey(m_nSurveyId)
        Dim nCategoryId As Integer = CInt(Request.Params("CategoryId"))
        If MySurvey.RemoveDataSource(nCategoryId) Then
            mdUsefull.TraceInReport(csReportEvent.eEventType.DeleteCategory, m_nSurveyId, nCategoryId, 0, 0)
        Else
            m_nErrorId = -1
            m_strErrorDescription = MySurvey.LastException.Message
        End If
    End Sub

    Private Sub SaveCategoryOrder()
        ' Here CategoryId carries the whole ordering string, which is passed unchanged to
        ' SetDataSourcesOrder; that method defines its format.
        Dim strCategoryIds As String = Request.Params("CategoryId")
        Dim MySurvey As SyvonixSurvey.ISurvey = SyvonixSurvey.SurveyFactory.GetSurvey(m_nSurveyId)
        If MySurvey.SetDataSourcesOrder(strCategoryIds) Then
            mdUsefull.TraceInReport(csReportEvent.eEventType.SaveCategory, m_nSurveyId, 0, 0, 0)
        Else
            m_nErrorId = -1
            m_strErrorDescription = MySurvey.LastException.Message
        End If
    End Sub

    ''' <summary>
    ''' Appends the menu definition to the script prefix set in Page_Load; each Action names the
    ''' client function the item triggers, and Separator items take empty names.
    ''' </summary>
    Private Sub GetContextualMenu()
        '15/09/05 popup menu
        Dim mnu As csJSMenu
        mnu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")
        mnu.MenuBarName = "MyContextMenu"

        '-----------------------------
        mnu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuAddCategory", m_MyTranslation("mnuAddCategory")))
        mnu("mnuAddCategory").IconSrc = "../../../../Styles/Images/Icon16x/QesFile.png"
        mnu("mnuAddCategory").Action = "AddCategory"

        '-----------------------------
        mnu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        '-----------------------------
        mnu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDelete", m_MyTranslation("mnuRemove")))
        mnu("mnuDelete").IconSrc = "../../../../Styles/Images/Icon16x/Delete.png"
        mnu("mnuDelete").Action = "DeleteCategory"

        '-----------------------------
        m_strContextualMenu &= mnu.GetJSMenu(False)

        '/15/09/05
    End Sub

    ''' <summary>
    ''' These numeric values are what the client posts in the Action field.
    ''' </summary>
    Enum eAction
        None = 0
        Add = 1
        Remove = 2
        UpdateOrder = 3
    End Enum
End Class
