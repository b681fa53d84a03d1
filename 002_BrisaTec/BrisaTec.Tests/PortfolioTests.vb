Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Web
Imports Analysis.UserData
Imports Analysis.XTab
Imports SyvonixCommon
Imports SyvonixUsers

''' <summary>Portfolios saved at a level with their items and loading options, and portfolios imported for another user.</summary>
Public Class PortfolioTests

    ''' <summary>
    ''' The test database folder. Two tests also point the application's physical path at it, so
    ''' files written during import land there.
    ''' </summary>
    Private Shared ReadOnly Folder As String = TestDatabase.Folder

    <Fact>
    Public Sub PortfolioAndItemAreSavedWithLoadingOptions()
        ' GetPortfolio with no argument gives a new, unsaved portfolio. With an id it loads the
        ' stored one.
        Dim portfolio As IPortfolio = PortfolioFactory.GetPortfolio()
        portfolio.Name = "Q4"
        portfolio.SurveyId = 1
        portfolio.ApplyTo = 2
        ' Save with a user records that user as CreatedBy, as checked two lines below.
        Assert.True(portfolio.Save(New User(1)))
        Dim saved As IPortfolio = PortfolioFactory.GetCollection(1, New User(1)).Single(Function(p) p.Id = portfolio.Id)
        Assert.Equal(2, saved.ApplyTo)
        Assert.Equal(1, saved.CreatedBy)
        ' GetPortfolioItem(0) gives a new item. It can only be saved after its PortfolioId is set
        ' to a portfolio that already has an id.
        Dim item As IPortfolioItem = PortfolioFactory.GetPortfolioItem(0)
        item.Name = "Sex by age"
        item.PortfolioId = portfolio.Id
        ' The option is stored under the "XTabSettings" key and is read back from the loaded item
        ' as ePortfolioItemLoadingType.Static.
        item.LoadingOptions.Update("XTabSettings", ePortfolioItemLoadingType.ePortfolioItemLoadingOptionsStatic)
        Assert.True(item.Save())
        Dim loaded As IPortfolioItem = PortfolioFactory.GetPortfolio(portfolio.Id).Items.Single()
        Assert.Equal(ePortfolioItemLoadingType.Static, loaded.LoadingOptions("XTabSettings"))
    End Sub

    ''' <summary>The export options that ProfileSettingsAsynch edits on a portfolio's settings are those it saves.</summary>
    <Fact>
    Public Sub EditedExportOptionsAreKeptAndSaved()
        Dim portfolio As IPortfolio = PortfolioFactory.GetPortfolio()
        portfolio.Name = "Export"
        portfolio.SurveyId = 1
        Assert.True(portfolio.Save(New User(1)))
        Dim stored As IPortfolio = PortfolioFactory.GetPortfolio(portfolio.Id)
        stored.Settings.ExportOptions.IsOneTabPerSheet = True
        stored.Settings.ExportOptions.SummaryHeader.Left = "Sales"
        ' Save without a user, on a portfolio that was loaded from the store, must write the
        ' edited export settings back.
        Assert.True(stored.Save())
        Dim loaded As IMergeOptionsExport = PortfolioFactory.GetPortfolio(portfolio.Id).Settings.ExportOptions
        Assert.True(loaded.IsOneTabPerSheet)
        Assert.Equal("Sales", loaded.SummaryHeader.Left)
        ' Fresh settings have IsOneTabPerSheet False, so the True read above comes from the save
        ' and not from a default.
        Assert.False(PortfolioFactory.GetPortfolioSettings().ExportOptions.IsOneTabPerSheet)
    End Sub

    <Fact>
    Public Sub PortfolioIsImportedForAnotherUser()
        ' The physical path is set to the test folder so the import report file can be created
        ' there.
        SyvonixCommon.AppSettings.GetInstance()(SyvonixCommon.AppSettings.eKey.PhysicalAppPath) = Folder
        Dim xml As New Xml.XmlDocument()
        ' A serialised object (here a string) uploaded in a Definition attribute is not deserialised
        Dim payload As New MemoryStream()
        ' BinaryFormatter turns a string into bytes, which go base64-encoded into item A's
        ' Definition. The Null check below shows the import leaves such data undeserialised.
        Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(payload, "payload")
        ' Item B carries its loading options as escaped XML. XTabSettings='0' must come back as
        ' Static once the item is saved.
        xml.LoadXml("<Portfolio><Item Name=""A"" Definition=""" & Convert.ToBase64String(payload.ToArray()) & """/><Item Name=""B"" LoadingOptions=""&lt;o XTabSettings='0'/&gt;""/></Portfolio>")
        Dim context As IXTabDefinitionContext = XTabFactory.GetDefinitionContext(1, 2, 1)
        ' The report gathers the import log. Its file must mention item B, as checked at the end.
        Dim report As IPortfolioReport = PortfolioFactory.GetPorfolioReport()
        Dim portfolio As IPortfolio = PortfolioFactory.GetPorfolioFromAnalyseXml(xml, context, report)
        Assert.Null(portfolio.Items(0).Definition)
        portfolio.Name = "Imported"
        ' Saving for user 2 makes that user the owner, whatever user the source portfolio had.
        Assert.True(portfolio.Save(New User(2)))
        For Each item As IPortfolioItem In portfolio.Items
            ' Items get the portfolio's id only after the portfolio's Save has assigned it; saving
            ' an item before then would leave it with no portfolio.
            item.PortfolioId = portfolio.Id
            Assert.True(item.Save(context))
        Next
        Dim saved As IPortfolio = PortfolioFactory.GetPortfolio(portfolio.Id)
        Assert.Equal(2, saved.CreatedBy)
        ' The items keep their source order, A then B.
        Assert.Equal({"A", "B"}, saved.Items.Select(Function(i) i.Name))
        Assert.Equal(ePortfolioItemLoadingType.Static, saved.Items(1).LoadingOptions("XTabSettings"))
        Assert.Contains("B", File.ReadAllText(report.FilePath))
    End Sub

    <Fact>
    Public Sub ImportFormSendsTheSurveyOnce()
        ' ImportPortfolio.aspx opens the upload form with ?surveyId=, and the form posts back to that address: Request.Params joins both
        Dim pages As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src", "Pages", "Analysis"))
        ' Captures the query string in the iframe's src attribute, which still holds the server
        ' expression for the survey id.
        Dim frame As String = Regex.Match(File.ReadAllText(Path.Combine(pages, "ImportPortfolio.aspx")), "src=""ImportPortfolioIFrame\.aspx\?([^""]*)""").Groups(1).Value
        Dim params As Specialized.NameValueCollection = HttpUtility.ParseQueryString(frame.Replace("<%= m_nSurveyId %>", "1"))
        ' Each named input or select is added with "2", as a form post would add it.
        ' NameValueCollection joins repeated keys with commas. A form field also named surveyId
        ' would therefore turn that value into "1,2", so expecting "1" shows the survey is sent
        ' only once.
        For Each field As Match In Regex.Matches(File.ReadAllText(Path.Combine(pages, "ImportPortfolioIFrame.aspx")), "<(?:input|select)[^>]* name=""(\w+)""")
            params.Add(field.Groups(1).Value, "2")
        Next
        Assert.Equal({"1", "2", "2", "2"}, {params("surveyId"), params("userId"), params("levelId"), params("txtName")})
    End Sub

    <Fact>
    Public Sub FolderSavedWithoutUserIsTheSignedInUsersAndListed()
        ' SaveToPortFolioIFrame saves the "Default" folder of a first visit with Save(), adds that object to the list and lists the folders whose CreatedBy is the user
        TestDatabase.InRequest("manager", Sub()
                                              ' InRequest runs this inside a request signed in as
                                              ' "manager", user 3 in the test data.
                                              Dim folder As IPortfolio = PortfolioFactory.GetPortfolio()
                                              folder.Name = "Default"
                                              folder.SurveyId = 1
                                              ' Save with no user takes the signed-in user as
                                              ' owner, so CreatedBy becomes 3.
                                              Assert.True(folder.Save())
                                              Assert.Equal(3, folder.CreatedBy)
                                              ' The folder must appear in user 3's listing for the
                                              ' survey with the same owner, since the page lists
                                              ' the folders whose CreatedBy is the user.
                                              Assert.Contains(PortfolioFactory.GetCollection(1, New User(3)), Function(p) p.Id = folder.Id AndAlso p.CreatedBy = 3)
                                          End Sub)
    End Sub

    <Fact>
    Public Sub OnlyTheOwnerChangesAFolderAndUpToHisSaveLevel()
        ' The analyst (level 1) works from SaveToPortFolioIFrame on the folders of the manager, and saves at the company level
        SyvonixCommon.AppSettings.GetInstance()(SyvonixCommon.AppSettings.eKey.PhysicalAppPath) = Folder
        Dim managers As IPortfolio = PortfolioFactory.GetPortfolio()
        managers.Name = "Manager's"
        managers.SurveyId = 1
        ' The folder belongs to user 3, so the analyst signed in below is not its owner.
        Assert.True(managers.Save(New User(3)))
        TestDatabase.InRequest("analyst", Sub()
                                              Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
                                              Dim folders As New BrisaTec.SaveToPortFolioAsynch()
                                              ' Private fields are set by reflection to stand in
                                              ' for what the page would read from its request.
                                              ' Rename and delete are then tried on the manager's
                                              ' folder.
                                              folders.GetType().GetField("m_nFolderId", flags).SetValue(folders, managers.Id)
                                              folders.GetType().GetField("m_strFolderName", flags).SetValue(folders, "Analyst's")
                                              folders.GetType().GetMethod("RenamePortfolio", flags).Invoke(folders, Nothing)
                                              folders.GetType().GetMethod("DeletePortfolio", flags).Invoke(folders, Nothing)
                                              ' Id 0 with apply-to level 3 makes AddPortfolio try
                                              ' to create a new folder at a level above the
                                              ' analyst's save level. It uses the folder name set
                                              ' earlier.
                                              folders.GetType().GetField("m_nFolderId", flags).SetValue(folders, 0)
                                              folders.GetType().GetField("m_nApplyTo", flags).SetValue(folders, 3)
                                              folders.GetType().GetMethod("AddPortfolio", flags).Invoke(folders, Nothing)
                                              Dim items As New BrisaTec.SaveToPortFolioIFrame()
                                              ' The request holds the item to add to the manager's
                                              ' folder: caption "Sales", survey 1, loading option
                                              ' XTabSettings 0.
                                              GetType(Web.UI.Page).GetField("_request", flags).SetValue(items, Web.HttpContext.Current.Request)
                                              items.GetType().GetField("m_nFolderId", flags).SetValue(items, managers.Id)
                                              items.GetType().GetMethod("SavePortFolioContent", flags).Invoke(items, Nothing)
                                          End Sub, "ItemId=0&ItemCaption=Sales&sry=1&loadOpt=XTabSettings:0")
        ' The name is unchanged, no item was added and no "Analyst's" folder exists for user 2, so
        ' each of the four calls was refused.
        Dim kept As IPortfolio = PortfolioFactory.GetPortfolio(managers.Id)
        Assert.Equal("Manager's", kept.Name)
        Assert.Empty(kept.Items)
        Assert.DoesNotContain(PortfolioFactory.GetCollection(1, New User(2)), Function(p) p.Name = "Analyst's")
    End Sub

    <Fact>
    Public Sub OnlyTheOwnerChangesAFolderOpenedFromItsLink()
        ' The analyst opens the manager's folder in SelFoldersIFrame from its folder link, and renames, re-options and deletes
        Dim managers As IPortfolio = PortfolioFactory.GetPortfolio()
        managers.Name = "Manager's"
        managers.SurveyId = 1
        Assert.True(managers.Save(New User(3)))
        Dim item As IPortfolioItem = PortfolioFactory.GetPortfolioItem(0)
        item.Name = "Sex by age"
        item.PortfolioId = managers.Id
        ' The manager's folder gets one item, which the analyst will try to rename, re-option and
        ' delete.
        Assert.True(item.Save())
        TestDatabase.InRequest("analyst", Sub()
                                              Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
                                              Dim folder As New BrisaTec.SelFoldersIFrame()
                                              GetType(Web.UI.Page).GetField("_request", flags).SetValue(folder, Web.HttpContext.Current.Request)
                                              folder.GetType().GetField("m_nFolderId", flags).SetValue(folder, managers.Id)
                                              ' Each private action runs on the same page, against
                                              ' the same request values and the manager's folder
                                              ' id.
                                              For Each action As String In {"SavePortfolio", "RenamePortfolioItem", "SaveLoadingOptions", "DeletePortfolioItem"}
                                                  folder.GetType().GetMethod(action, flags).Invoke(folder, Nothing)
                                              Next
                                              ' and the export options of the profile settings, by the folder's id
                                              Dim settings As New BrisaTec.ProfileSettingsAsynch()
                                              GetType(Web.UI.Page).GetField("_request", flags).SetValue(settings, Web.HttpContext.Current.Request)
                                              ' SavePortfolioSettings finds the folder from
                                              ' portfolioId and would set one tab per sheet from
                                              ' exportOneTabPerSheet.
                                              settings.GetType().GetMethod("SavePortfolioSettings", flags).Invoke(settings, Nothing)
                                          End Sub, "FolderName=Analyst's&FolderContentId=" & item.Id & "&FolderContentCaption=Sales&loadingOptions=XTabSettings:0&portfolioId=" & managers.Id & "&exportImageType=1&exportOneTabPerSheet=true")
        Dim kept As IPortfolio = PortfolioFactory.GetPortfolio(managers.Id)
        Assert.Equal("Manager's", kept.Name)
        ' Export options stay at their default False, and the item keeps its name and its Dynamic
        ' loading option, so none of the analyst's changes was stored.
        Assert.False(kept.Settings.ExportOptions.IsOneTabPerSheet)
        Assert.Equal(ePortfolioItemLoadingType.Dynamic, kept.Items.Single(Function(i) i.Name = "Sex by age").LoadingOptions("XTabSettings"))
    End Sub

    <Fact>
    Public Sub ImportPastTheRightsPortfolioLimitIsRefused()
        ' ImportPortfolioIFrame counts the user's portfolios of the survey in AV_Folders, where they are saved
        Dim q As Query = QueryFactory.GetQuery()
        ' Right 60 allows one Portfolio unit through MaxUnits="1".
        Assert.True(q.Execute("INSERT INTO AV_Rights(RightId,RightName,Definition) VALUES(60,'One folder','<Right><Analyse><Item Name=""Portfolio"" Visible=""1"" Level=""1"" MaxUnits=""1""/></Analyse></Right>')"))
        Assert.True(q.Execute("INSERT INTO AV_Users(UserId,UserName,UserLogin,RightId,GroupId) VALUES(60,'Limited','limited',60,2)"))
        Dim page As New BrisaTec.ImportPortfolioIFrame()
        ' CheckMaxPortfolio is called with user 60's right, survey 1 and user 60. It returns True
        ' while the user's folder count for the survey is below MaxUnits.
        Dim check As Func(Of Boolean) = Function() CBool(page.GetType().GetMethod("CheckMaxPortfolio", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(page, {New Right(New User(60).RightId), 1, 60}))
        Assert.True(check())
        Dim portfolio As IPortfolio = PortfolioFactory.GetPortfolio()
        portfolio.SurveyId = 1
        Assert.True(portfolio.Save(New User(60)))
        ' With one saved portfolio the count reaches the limit of 1, so the check fails.
        Assert.False(check())
        ' A failed check leaves its message in the page's private error field.
        Assert.Contains("Max folder save reached", CStr(page.GetType().GetField("m_strErrorMessage", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(page)))
    End Sub

End Class
