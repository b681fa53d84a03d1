Imports Analysis.UserData
Imports Analysis.XTab
Imports SyvonixCommon

''' <summary>A portfolio item's cross-tab run and written to an Excel file with its computed numbers.</summary>
Public Class ExportTests

    <Fact>
    Public Sub PortfolioItemResultsAreExportedWithTheirNumbers()
        ' Runs CrossTabTests' shared constructor, so the sample is laid out and survey 1 is open
        ' even when this class runs first.
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(CrossTabTests).TypeHandle)
        AppSettings.GetInstance()(AppSettings.eKey.PhysicalAppPath) = TestDatabase.Folder
        AppSettings.GetInstance()(AppSettings.eKey.CacheDelay) = "20"
        Dim questions As SyvonixSurvey.IQuestionCollection = SyvonixSurvey.SurveyFactory.GetSurvey(1).Questions
        ' Sets the same cache keys as CrossTabTests.Run, so the definition below is gender by
        ' region with the default calculations.
        WebCache.SetValue("TvwRow", New List(Of Object) From {questions.GetFromUniqueIdentifier("Q1")})
        WebCache.SetValue("TvwCol", New List(Of Object) From {questions.GetFromUniqueIdentifier("Q2")})
        WebCache.SetValue("Calculations", CalculationFactory.GetDefaultCollection())
        ' Id 0 gives a new item; its definition is taken from the cache before Save.
        Dim item As IPortfolioItem = PortfolioFactory.GetPortfolioItem(0)
        item.Name = "Gender by region"
        item.PortfolioId = 99
        item.Definition = XTabFactory.GetDefinitionFromWebCache()
        Assert.True(item.Save())
        Dim collection As IXTabResultsCollection = XTabFactory.GetResultsCollection()
        ' The site's portfolio controller for portfolio 99 runs the saved item by its Id.
        collection.Add(New BrisaTec.csPortfolioController(99).GetResults(item.Id))
        ' The slash in the export name becomes an underscore in the file name.
        Dim file As String = New XTabResultController(collection).Export(0, Nothing, "a/b")
        Assert.EndsWith("a_b.xls", file)
        Using s As New FileStream(file, FileMode.Open)
            Dim sheet As NPOI.SS.UserModel.ISheet = New NPOI.HSSF.UserModel.HSSFWorkbook(s).GetSheetAt(0)
            ' Row 2 holds the first data row, with its caption in column 0 and its numbers from
            ' column 2 on.
            Assert.Equal("Male", sheet.GetRow(2).GetCell(0).StringCellValue)
            ' Counts of Male by the regions then Total: 6, 4, 3, 13 (CrossTabTests)
            Assert.Equal({6.0, 4, 3, 13}, Enumerable.Range(2, 4).Select(Function(c) sheet.GetRow(2).GetCell(c).NumericCellValue))
        End Using
    End Sub

End Class
