''' <summary>
''' cette page sert de pont entre le serveur et le client
''' </summary>
Public Class SelSearchsIFrame
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

    ''' <summary>
    ''' Values of the ActionId request parameter; only Search (1) triggers any work in Page_Load.
    ''' </summary>
    Enum eActionId
        None = 0
        Search = 1
    End Enum

    ''' <summary>
    ''' File name for one serialized result page, e.g. index -1 gives Q~-1.bin and index 0 gives
    ''' Q~0.bin; Search and LoadWebCache must build it the same way.
    ''' </summary>
    Private Const BIN_FILE_FORMAT As String = "Q~{0}{1}"
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_nAction As eActionId = eActionId.None
    ''' <summary>
    ''' Set by Search to the result count minus one, e.g. 3 pages give 2, matching page indexes that
    ''' start at -1.
    ''' </summary>
    Protected m_nXmlCount As Int32 = 0
    Protected m_strContextualMenu As String = String.Empty
    ''' <summary>
    ''' Holds the server folder while Search writes its files, then is replaced by a relative URL to
    ''' that folder; stays empty when no search ran.
    ''' </summary>
    Protected m_strXmlPath As String = String.Empty

    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance
    Private m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser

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
        Page.EnableViewState = False

        ' Put user code to initialize the page here
        Dim bAsynch As Boolean = False
        If Request.Params("asynch") <> String.Empty Then bAsynch = SyvonixCommon.Converter.ToBoolean(Request.Params("asynch"))

        ' An asynchronous call only reloads a stored result page into the web cache and skips the
        ' menu and search work.
        If bAsynch = True Then
            LoadWebCache()
            Exit Sub
        End If

        ' CreateContextualMenu appends to this script, so the prefix must be set before it is
        ' called.
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"

        CreateContextualMenu()

        ' Any id other than 1 leaves the page doing nothing further.
        If Request.Params("ActionId") <> "" Then m_nAction = CInt(Request.Params("ActionId"))

        Select Case m_nAction
            Case eActionId.Search
                Search()
        End Select
    End Sub

    Private Sub LoadWebCache()
        ' Clears buffered output so the reply is only the single <r> element.
        Response.Clear()

        ' Search numbers the pages from -1 (the first one), so only an index below it is wrong.
        Dim nPage As Int32 = -2
        If Request.Params("idx") <> String.Empty Then nPage = CInt(Request.Params("idx"))

        ' The -2 default makes a missing idx fail here.
        If nPage < -1 Then
            WriteError("Wrong page index")
            Exit Sub
        End If

        ' Reads from the same search folder and file name that Search writes, e.g. idx 0 reads
        ' search\Q~0.bin.
        Dim strFileLocation As String = SyvonixCommon.AppContext.GetTempDirectory() & "search\" & String.Format(BIN_FILE_FORMAT, nPage, ".bin")

        If Not System.IO.File.Exists(strFileLocation) Then
            WriteError("Cannot find the binary file")
            Exit Sub
        End If

        ' The restored page replaces whatever TvwSearch held before.
        Dim oQstColl As SyvonixSurvey.IQuestionCollection = New QuestionSerializer().Deserialize(strFileLocation)

        ' Set the question collection in the web cache
        SyvonixCommon.WebCache.SetValue("TvwSearch", oQstColl)
        WriteSuccess()
    End Sub

    ''' <summary>
    ''' Reply for asynchronous calls: id 0 with an empty body on success, id 1 with the HTML-encoded
    ''' message on error, e.g. &lt;r id="1"&gt;Wrong page index&lt;/r&gt;.
    ''' </summary>
    Private Const RESPONSE_FORMAT As String = "<r id=""{0}"">{1}</r>"
    Private Sub WriteSuccess()
        Response.Write(String.Format(RESPONSE_FORMAT, 0, String.Empty))
        ' Response.End stops the request, so nothing else is written after the reply.
        Response.End()
    End Sub

    Private Sub WriteError(ByVal Message As String)
        Response.Write(String.Format(RESPONSE_FORMAT, 1, SyvonixCommon.Converter.HTMLEncode(Message)))
        Response.End()
    End Sub

    ''' <summary>
    ''' Recherche dans un Analyse
    ''' </summary>
    ''' <remarks>
    ''' la recherche se fait sur les labels, les noms de variables et sur la 1 ere ligne des questions
    ''' voir les surcharges des proprietés LabelContains, VariableNameContains et Welcome dans la classe clsQuestion
    ''' </remarks>
    Private Sub Search()
        ' Cleared first so an empty pattern leaves no result from an earlier search in the cache.
        SyvonixCommon.WebCache.RemoveValue("TvwSearch")
        Dim strPattern As String = Request.Params("Pattern")
        If strPattern <> String.Empty Then
            ' Only the value 1 turns these options on; any other value, or a missing one, means
            ' off.
            Dim bIsCaseSensitive As Boolean = (Request.Params("isCaseSensitive") = "1")
            Dim bIsMatchExact As Boolean = (Request.Params("isMatchExact") = "1")

            Dim nSurveyId As Integer = CInt(Request.Params("SurveyId"))

            Dim searchOptions As SyvonixSearch.ISearchOptions = New SyvonixSearch.SearchOptions()

            searchOptions.CaseSensitive = bIsCaseSensitive
            searchOptions.ExactMatch = bIsMatchExact
            ' CInt throws on a missing or non-numeric value, so this parameter and the numeric
            ' custom options below must be present.
            searchOptions.MaxResultsPerPage = CInt(Request.Params("MaxQuestionCount"))

            Dim hashCustomOptions As Hashtable = New Hashtable()

            hashCustomOptions.Add("LocationKey", CInt(Request.Params("LocationLevel")))
            hashCustomOptions.Add("PackageId", CInt(Request.Params("PackageId")))
            hashCustomOptions.Add("SelectMatchingResponses", SyvonixCommon.Converter.ToBoolean(Request.Params("isSelectMatchingResponses")))
            hashCustomOptions.Add("QuestionClassId", CInt(Request.Params("QuestionClass")))

            searchOptions.CustomOptions = hashCustomOptions
            Dim oResults As SyvonixSearch.ISearchResults = SyvonixSearch.SearchEngineFactory.GetSurveyStructureSearch(nSurveyId).Search(strPattern, searchOptions)

            m_strXmlPath = SyvonixCommon.AppContext.GetTempDirectory() & "search\"
            ' Removes the files of the previous search before the new pages are written.
            SyvonixCommon.FileIO.DeleteDirectory(m_strXmlPath)

            m_nXmlCount = oResults.Count - 1

            ' The first written page gets index -1 and each later non-empty page the next number;
            ' empty pages write no file and do not advance the index.
            Dim nPageIndex As Integer = -1
            ' Generate the .bin for each search page
            For Each oSearchPage As SyvonixSearch.ISearchResultPage In oResults
                If oSearchPage.Count > 0 Then
                    ' Only the first entry of a page is used; its object is the page's question
                    ' collection.
                    Dim oQstColl As SyvonixSurvey.IQuestionCollection = oSearchPage(0).GetObject()
                    SyvonixSurvey.SurveyStructure.GenerateXml(oQstColl, m_strXmlPath, nPageIndex, False)
                    ' Only the first page is cached here; LoadWebCache swaps in other pages on
                    ' request.
                    If nPageIndex = -1 Then
                        ' We set the collection in the web cache in order to get it for a future treeview export.
                        SyvonixCommon.WebCache.SetValue("TvwSearch", oQstColl)
                    End If
                    Dim strFileLocation As String = m_strXmlPath & String.Format(BIN_FILE_FORMAT, nPageIndex, ".bin")
                    Call New QuestionSerializer().Serialize(oQstColl, strFileLocation)
                    nPageIndex += 1
                End If
            Next
            ' Turns the folder into a URL relative to this page for the client.
            m_strXmlPath = "../.." & SyvonixCommon.AppContext.GetPathAsUrl(m_strXmlPath)
        End If
    End Sub
    ''' <summary>
    ''' Builds the Send to submenu and an optional open-responses item, filtered by the user's
    ''' rights, and appends the script to m_strContextualMenu. Edges appear only when both
    ''' ProfileColumns and ProfileEdges are visible.
    ''' </summary>
    Private Sub CreateContextualMenu()
        Dim menu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuMain", "mnuMain")
        menu.MenuBarName = "MyContextMenu"

        Dim mnuSendTo As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuSendTo", m_MyTranslation("mnuSendTo"))
        mnuSendTo.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSendToRows", m_MyTranslation("mnuRows")))
        mnuSendTo("mnuSendToRows").Action = "sendToRows"

        'get right
        Dim Right As SyvonixUsers.Right = SyvonixCommon.AppContext.GetRight

        If Right.Analyse("ProfileColumns").Visible Then
            mnuSendTo.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSendToCols", m_MyTranslation("mnuCols")))
            mnuSendTo("mnuSendToCols").Action = "sendToCols"

            If Right.Analyse("ProfileEdges").Visible Then
                mnuSendTo.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSendToEdges", m_MyTranslation("mnuEdges")))
                mnuSendTo("mnuSendToEdges").Action = "sendToEdges"
            End If
        End If

        ' The separator and the My view and Profile items are added regardless of rights here.
        mnuSendTo.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        mnuSendTo.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSendToMyView", m_MyTranslation("mnuSendToMyView")))
        mnuSendTo("mnuSendToMyView").Action = "sendToMyView"
        mnuSendTo("mnuSendToMyView").IconSrc = "../../../Styles/Images/Icon16x/Find.png"

        mnuSendTo.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSendToProfile", m_MyTranslation("mnuSendToProfile")))
        mnuSendTo("mnuSendToProfile").Action = "sendToProfile"
        mnuSendTo("mnuSendToProfile").IconSrc = "../../../Styles/Images/Icon16x/Profiles.png"

        mnuSendTo.MenuBarName = "mnuMain"
        mnuSendTo.isContentSubMenu = True

        menu.Add(mnuSendTo)

        ' The open-responses item gets its own separator only when the right allows it.
        If Right.Analyse("OpenResponses").Visible Then
            menu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
            menu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDisplayOpenResponses", m_MyTranslation("mnuDisplayOpenResponses")))
            menu("mnuDisplayOpenResponses").Action = "showOpenResponses"
        End If

        m_strContextualMenu &= menu.GetJSMenu(False)
    End Sub

    ''' <summary>
    ''' Serializer
    ''' </summary>
    Private Class QuestionSerializer
        Inherits SyvonixCommon.SerializerBase(Of SyvonixSurvey.IQuestionCollection)
    End Class
End Class
