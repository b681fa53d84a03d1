Imports Analysis.UserData
Imports Analysis.XTab
Imports SyvonixUsers

''' <summary>Portfolios saved at a level with their items and loading options, and portfolios imported for another user.</summary>
Public Class PortfolioTests

    Private Shared ReadOnly Folder As String = TestDatabase.Folder

    <Fact>
    Public Sub PortfolioAndItemAreSavedWithLoadingOptions()
        Dim portfolio As IPortfolio = PortfolioFactory.GetPortfolio()
        portfolio.Name = "Q4"
        portfolio.SurveyId = 1
        portfolio.ApplyTo = 2
        Assert.True(portfolio.Save(New User(1)))
        Dim saved As IPortfolio = PortfolioFactory.GetCollection(1, New User(1)).Single(Function(p) p.Id = portfolio.Id)
        Assert.Equal(2, saved.ApplyTo)
        Assert.Equal(1, saved.CreatedBy)
        Dim item As IPortfolioItem = PortfolioFactory.GetPortfolioItem(0)
        item.Name = "Sex by age"
        item.PortfolioId = portfolio.Id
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
        Assert.True(stored.Save())
        Dim loaded As IMergeOptionsExport = PortfolioFactory.GetPortfolio(portfolio.Id).Settings.ExportOptions
        Assert.True(loaded.IsOneTabPerSheet)
        Assert.Equal("Sales", loaded.SummaryHeader.Left)
        Assert.False(PortfolioFactory.GetPortfolioSettings().ExportOptions.IsOneTabPerSheet)
    End Sub

    <Fact>
    Public Sub PortfolioIsImportedForAnotherUser()
        SyvonixCommon.AppSettings.GetInstance()(SyvonixCommon.AppSettings.eKey.PhysicalAppPath) = Folder
        Dim xml As New Xml.XmlDocument()
        xml.LoadXml("<Portfolio><Item Name=""A""/><Item Name=""B"" LoadingOptions=""&lt;o XTabSettings='0'/&gt;""/></Portfolio>")
        Dim context As IXTabDefinitionContext = XTabFactory.GetDefinitionContext(1, 2, 1)
        Dim report As IPortfolioReport = PortfolioFactory.GetPorfolioReport()
        Dim portfolio As IPortfolio = PortfolioFactory.GetPorfolioFromAnalyseXml(xml, context, report)
        portfolio.Name = "Imported"
        Assert.True(portfolio.Save(New User(2)))
        For Each item As IPortfolioItem In portfolio.Items
            item.PortfolioId = portfolio.Id
            Assert.True(item.Save(context))
        Next
        Dim saved As IPortfolio = PortfolioFactory.GetPortfolio(portfolio.Id)
        Assert.Equal(2, saved.CreatedBy)
        Assert.Equal({"A", "B"}, saved.Items.Select(Function(i) i.Name))
        Assert.Equal(ePortfolioItemLoadingType.Static, saved.Items(1).LoadingOptions("XTabSettings"))
        Assert.Contains("B", File.ReadAllText(report.FilePath))
    End Sub

End Class
