Imports System.Reflection
Imports System.Web
Imports SyvonixCommon
Imports SyvonixSurvey
Imports SyvonixUsers

''' <summary>The analysis panels' pages run as the site runs them, for the signed-in administrator on the sample survey:
''' the variables panel, the pages of search results, the survey file explorer and the survey packages page.</summary>
Public Class PanelTests
    Implements IDisposable

    ''' <summary>
    ''' One session for the admin user, made once; each request sends its Id in the session cookie.
    ''' </summary>
    Private Shared ReadOnly Session As AppContext.UserSession = AppContext.CreateSession(New User(User.FindByLogin("admin")))

    ''' <summary>
    ''' Runs before any test of the class; the data folder is set as the site path in the app
    ''' settings and, with "/", as the application's physical and virtual paths in the app domain.
    ''' </summary>
    Shared Sub New()
        ' The sample survey opened; the site's folder for the pages' temporary files and configuration.
        TestDatabase.LayOutSample()
        AppContext.OpenSurvey(1)
        AppSettings.GetInstance()(AppSettings.eKey.PhysicalAppPath) = TestDatabase.Folder & "site\"
        AppDomain.CurrentDomain.SetData(".appPath", TestDatabase.Folder)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
    End Sub

    ''' <summary>A request of the session (GET, or POST when posted; query given) on the sample survey; its output goes to Output.</summary>
    Private Shared Sub SignIn(ByVal query As String, Optional ByVal posted As Boolean = False)
        ' A fresh writer for each request, so Output holds only that page's response.
        Output = New StringWriter()
        Dim request As New HttpRequest("page.aspx", "http://127.0.0.1/Pages/Analysis/page.aspx", query)
        ' HttpRequest offers no setter for its method, so reflection sets the private field to
        ' POST.
        If posted Then GetType(HttpRequest).GetField("http_method", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(request, "POST")
        request.Cookies.Add(New HttpCookie(AppContext.SESSION_COOKIE, Session.Id))
        HttpContext.Current = New HttpContext(request, New HttpResponse(Output))
        ' Survey 1 is opened again once the new context is current.
        AppContext.OpenSurvey(1)
    End Sub

    ''' <summary>Runs the page for such a request and gives it back.</summary>
    Private Shared Function Run(Of T As {UI.Page, New})(ByVal query As String, Optional ByVal posted As Boolean = False) As T
        ' A new page for each run, with the query and the POST flag as in SignIn.
        SignIn(query, posted)
        Dim page As New T()
        ' As the markup's AutoEventWireup="false": Page_Load runs once, through Handles.
        GetType(UI.Control).GetProperty("AutoEventWireup", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(page, False)
        ' ProcessRequest runs the whole page lifecycle against HttpContext.Current and writes to
        ' Output.
        CType(page, IHttpHandler).ProcessRequest(HttpContext.Current)
        Return page
    End Function

    Private Shared Output As StringWriter

    ''' <summary>The other tests run without a request.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit disposes the test class instance after each test, so no test inherits the previous
        ' request.
        HttpContext.Current = Nothing
    End Sub

    Private Shared Function Field(ByVal page As Object, ByVal name As String) As Object
        ' Reads a page's private instance field by name, to check state the page keeps only
        ' internally.
        Return page.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(page)
    End Function

    <Fact>
    Public Sub VariablesPanelListsTheLevelsCalculatedQuestionsAndTheTreeCopiesOneIntoRows()
        ' A plain GET for the session comes before anything is saved.
        SignIn("")
        Dim variable As ICalculatedQuestion = CalculatedQuestionFactory.GetCalculatedQuestion()
        variable.Name = "Age band"
        variable.SurveyId = 1
        variable.Type = eCalculatedQuestionType.Multiple
        ' Level 1 decides which panel lists the question: the level 2 request below must not show
        ' it, and the level 1 request must.
        variable.LevelId = 1
        variable.Responses.Add(CalculatedQuestionFactory.GetResponse("Under 40", "age < 40"))
        variable.Responses.Add(CalculatedQuestionFactory.GetResponse("40 and over", "age >= 40"))
        Assert.True(variable.Save())
        Run(Of BrisaTec.SelVariables)("LevelId=2")
        Assert.DoesNotContain(CType(WebCache.GetValue("TvwVariables"), IQuestionCollection), Function(q) q.Id = variable.Id)
        Run(Of BrisaTec.SelVariables)("LevelId=1")
        Dim listed As IQuestion = CType(WebCache.GetValue("TvwVariables"), IQuestionCollection).Single(Function(q) q.Id = variable.Id)
        WebCache.SetValue("TvwRow", QuestionFactory.GetCollection())
        WebCache.SetValue("TvwCol", QuestionFactory.GetCollection())
        ' Adds the listed question from TvwVariables to TvwRow; "<r id="0">" is the page's reply
        ' when the add succeeds.
        Run(Of BrisaTec.AsynchTreeView)("action=add&tvw=TvwRow&tvwSrc=TvwVariables&q=" & listed.UniqueIdentifier)
        Assert.Contains("<r id=""0"">", Output.ToString())
        ' The row built from the cache keeps the calculated question's response scripts.
        Dim row As Analysis.XTab.XTabQuestion = Analysis.XTab.XTabFactory.GetDefinitionFromWebCache().Rows.Single()
        Assert.Equal({"age < 40", "age >= 40"}, row.Responses.Select(Function(r) r.Script))
        ' The variable stays in TvwVariables, so the add copies it rather than moving it.
        Assert.Contains(CType(WebCache.GetValue("TvwVariables"), IQuestionCollection), Function(q) q.Id = variable.Id)
    End Sub

    <Fact>
    Public Sub ScriptPageSavesTheCalculatedQuestionOfItsOwnerOnly()
        SignIn("")
        Dim variable As ICalculatedQuestion = CalculatedQuestionFactory.GetCalculatedQuestion()
        variable.Name = "Older"
        variable.SurveyId = 1
        variable.Script = "age>40"
        Assert.True(variable.Save())
        ' A POST with VariableId updates the existing question; each request appends its own
        ' Caption.
        Dim query As String = "Action=1&Type=0&SaveLevel=1&LoopLevel=0&SurveyId=1&Script=age%3C40&DefaultScriptSeparator=%3B&isUseBreakLine=false&VariableId=" & variable.Id
        Run(Of BrisaTec.AsynchVariable)(query & "&Caption=Younger", True)
        ' The owner's request renames the question to Younger.
        Assert.Equal("Younger", CalculatedQuestionFactory.GetCalculatedQuestion(variable.Id, False).Name)
        ' The analyst's question: the administrator's NumVariable shows it disabled
        Assert.True(SyvonixDAL.QueryFactory.GetQuery().Execute("UPDATE AV_CalculatedQuestions SET UserId=2 WHERE CalculatedQuestionId=?", variable.Id))
        ' Once UserId is 2, the same POST from the administrator leaves the name unchanged.
        Run(Of BrisaTec.AsynchVariable)(query & "&Caption=Oldest", True)
        Assert.Equal("Younger", CalculatedQuestionFactory.GetCalculatedQuestion(variable.Id, False).Name)
    End Sub

    <Fact>
    Public Sub QuestionSentFromTheMainTreeKeepsItsSelectionThereWhenThePanelsCopyChanges()
        SignIn("")
        ' Both trees start empty for the session.
        WebCache.SetValue("TvwMain", QuestionFactory.GetCollection())
        WebCache.SetValue("TvwRow", QuestionFactory.GetCollection())
        ' Unticks response Q3R1 in the main tree, then sends Q3 to the rows.
        Run(Of BrisaTec.AsynchTreeView)("action=chk&tvw=TvwMain&q=Q3&r=Q3R1&chkV=false")
        Run(Of BrisaTec.AsynchTreeView)("action=add&tvw=TvwRow&tvwSrc=TvwMain&q=Q3")
        ' Ticking the response in the row tree must not reach the main tree's question, which
        ' stays unticked.
        Run(Of BrisaTec.AsynchTreeView)("action=chk&tvw=TvwRow&q=Q3&r=Q3R1&chkV=true")
        Assert.False(CType(WebCache.GetValue("TvwMain"), IQuestionCollection)(0).Responses.GetFromUniqueIdentifier("Q3R1").IsSelected)
    End Sub

    <Fact>
    Public Sub SearchPagesReloadTheFirstPageAndRefuseAMissingIndex()
        ' A first search fills TvwSearch; its first caption is kept for comparison.
        Run(Of BrisaTec.SelSearchsIFrame)("ActionId=1&Pattern=e&SurveyId=1&MaxQuestionCount=1&LocationLevel=0&PackageId=0&QuestionClass=-1")
        Dim first As String = CType(WebCache.GetValue("TvwSearch"), IQuestionCollection)(0).Caption
        ' An asynchronous request with idx=0 loads a page whose first question differs.
        Run(Of BrisaTec.SelSearchsIFrame)("asynch=true&idx=0")
        Assert.NotEqual(first, CType(WebCache.GetValue("TvwSearch"), IQuestionCollection)(0).Caption)
        ' idx=-1 brings back the first page: a success reply and the first caption again.
        Run(Of BrisaTec.SelSearchsIFrame)("asynch=true&idx=-1")
        Assert.Contains("<r id=""0"">", Output.ToString())
        Assert.Equal(first, CType(WebCache.GetValue("TvwSearch"), IQuestionCollection)(0).Caption)
        ' Without idx the page answers with id 1 and "Wrong page index".
        Run(Of BrisaTec.SelSearchsIFrame)("asynch=true")
        Assert.Contains("<r id=""1"">Wrong page index</r>", Output.ToString())
    End Sub

    <Fact>
    Public Sub OpenListEscapesALineBreakOfADescriptionForItsScriptString()
        ' Open.aspx puts the surveys' XML into a '...' script string, which a raw line break would end
        Dim survey As ISurvey = SurveyFactory.GetSurvey(1)
        ' A CRLF in the description must reach m_strXmlFlow as the escapes \r\n, not as a raw line
        ' break.
        survey.Description = "First line" & vbCrLf & "second line"
        Assert.True(survey.Save())
        Assert.Contains("First line\r\nsecond line", CStr(Field(Run(Of BrisaTec.Open)("OpenMode=1"), "m_strXmlFlow")))
    End Sub

    <Fact>
    Public Sub ExplorerGoingBackKeepsThePathUnderTheBackslashRootAndNewFoldersLandThere()
        ' The questionnaires folder becomes a root that holds Sub\Deeper.
        Dim root As String = TestDatabase.Folder & "Explorer\Surveys\"
        Directory.CreateDirectory(root & "Sub\Deeper\")
        AppSettings.GetInstance()(AppSettings.eKey.QuestionnairesFolder) = root
        ' Going back from Sub\Deeper\ leaves the path at Sub\, with Sub selected.
        Dim back As Object = Run(Of BrisaTec.OpenExplorerIFrame)("TypeOfFile=0&lastPath=" & HttpUtility.UrlEncode("Sub\Deeper\") & "&isBack=true")
        Assert.Equal("Sub\", Field(back, "m_strPath"))
        Assert.Equal("Sub", Field(back, "m_strSelDirName"))
        ' A POST with NewItemName creates the folder under the given lastPath, and Sub stays
        ' selected.
        Dim made As Object = Run(Of BrisaTec.OpenExplorerIFrame)("TypeOfFile=0&lastPath=" & HttpUtility.UrlEncode(Field(back, "m_strPath")) & "&NewItemName=Made", True)
        Assert.True(Directory.Exists(root & "Sub\Made"))
        Assert.Equal("Sub", Field(made, "m_strSelDirName"))
        ' With TypeOfFile -1 the folder is created as well.
        Run(Of BrisaTec.OpenExplorerIFrame)("TypeOfFile=-1&lastPath=" & HttpUtility.UrlEncode("Sub\") & "&NewItemName=AllFiles", True)
        Assert.True(Directory.Exists(root & "Sub\AllFiles"))
        ' Going back from Sub\ stops at the root: the path and the selected name are empty.
        Dim top As Object = Run(Of BrisaTec.OpenExplorerIFrame)("TypeOfFile=0&lastPath=" & HttpUtility.UrlEncode("Sub\") & "&isBack=true")
        Assert.Equal("", Field(top, "m_strPath"))
        Assert.Equal("", Field(top, "m_strSelDirName"))
    End Sub

    <Fact>
    Public Sub PackageNamedWithASlashKeepsItsNameAndRemovedQuestions()
        ' strUnchecked carries the name and the removed items; the name keeps its own slash, and
        ' "4$5" after the last slash gives the items 4 and 5.
        Run(Of BrisaTec.IFrameSurveyPackages)("SurveyId=1&Action=1&PackageId=0&strUnchecked=" & HttpUtility.UrlEncode("North/South/4$5"), True)
        Dim package As ISurveyPackage = SurveyPackageFactory.GetCollection(1).Single(Function(p) p.Name = "North/South")
        Assert.Equal({"4", "5"}, package.RemoveItems)
        ' A delete in the address (a GET) is no post of the page: the package stays
        Run(Of BrisaTec.IFrameSurveyPackages)("SurveyId=1&Action=2&PackageId=" & package.Id)
        Assert.Contains(SurveyPackageFactory.GetCollection(1), Function(p) p.Id = package.Id)
        ' The package is removed through its own Delete instead.
        Assert.True(package.Delete())
    End Sub

    <Fact>
    Public Sub CalculatedResponsePageListsTheCaptionsAsScriptStringsAndOpensWhenItsTreeIsNoLongerCached()
        ' BuildCalculatedResponse puts the captions of the question's responses into '...' script strings; a response to edit whose
        ' panel tree is no longer cached opens as a new one
        File.WriteAllLines(TestDatabase.Folder & "Units.qes", {"SURVEY|Units", "QUESTION|1|unit|Unit|single|1", "RESPONSE|1|1|Sales\North"})
        Assert.True(SyvonixDAL.QueryFactory.GetQuery().Execute("INSERT INTO AV_Surveys(SurveyId,Name,ServerId,DataSource,DataSourceType) VALUES(54,'Units',1,'Units.qes',0)"))
        SignIn("")
        AppContext.OpenSurvey(54)
        ' A page built without running it; its fields are set, and LoadResponse is invoked, by
        ' reflection.
        Dim page As New BrisaTec.BuildCalculatedResponse()
        page.GetType().GetField("m_strQuestionKey", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(page, "Q1")
        page.GetType().GetMethod("LoadResponse", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(page, Nothing)
        ' The caption is put in single quotes with its backslash doubled.
        Assert.Equal("'Sales\\North'", Field(page, "m_strResponsesList"))
        ' Removing TvwRow from the cache makes the next response to edit impossible to find.
        WebCache.RemoveValue("TvwRow")
        page = New BrisaTec.BuildCalculatedResponse()
        For Each f As String() In {({"m_strQuestionKey", "Q1"}), ({"m_strLocation", "TvwRow"}), ({"m_strEntryCode", "Q1R1"})}
            page.GetType().GetField(f(0), BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(page, f(1))
        Next
        page.GetType().GetMethod("LoadResponse", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(page, Nothing)
        ' The response then opens as a new one, captioned with the translation of txtNew.
        Assert.Equal(AppContext.GetTranslation()("txtNew"), Field(page, "m_strResponseCaption"))
    End Sub

    <Fact>
    Public Sub ScriptEditorShowsTheStoredScriptAndCaptionsAsTheyAre()
        ' ScriptToolBar writes a numeric calculated question's script into its textarea, and a closed one's response captions into its list
        SignIn("")
        ' The script holds quotes and an entity; InitForm builds the textarea from GlobalScript.
        Dim bar As New BrisaTec.ScriptToolBar() With {.GlobalScript = "comment = ""R&amp;D"" OR age > 40"}
        bar.GetType().GetMethod("InitForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(bar, Nothing)
        Dim area As String = CStr(Field(bar, "m_strTextArea"))
        ' The text between the first ">" and "</textarea>", HTML-decoded once, must equal the
        ' script exactly.
        Assert.Equal(bar.GlobalScript, HttpUtility.HtmlDecode(area.Substring(area.IndexOf(">") + 1).Replace("</textarea>", "")))
        bar = New BrisaTec.ScriptToolBar() With {.IsClosed = True}
        bar.Responses.Add(CalculatedQuestionFactory.GetResponse("R&amp;D", "age < 40"))
        bar.GetType().GetMethod("InitForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(bar, Nothing)
        Dim list As String = CStr(Field(bar, "m_strResponsesList"))
        ' Skips the 13 characters of class="Item">; decoding once gives back the caption exactly
        ' as it was given.
        Assert.Equal("R&amp;D", HttpUtility.HtmlDecode(list.Substring(list.IndexOf("class=""Item"">") + 13).Replace("</td></tr>", "")))
    End Sub

End Class
