Imports Analysis.XTab

''' <summary>Cross-tab results written to an Excel file by the result controller.</summary>
Public Class ExportTests

    Private Shared ReadOnly Folder As String = TestDatabase.Folder

    <Fact>
    Public Sub ResultsAreExportedWithTheirNumbers()
        Dim results As New XTabResults()
        Dim page As New XTabResultPage With {.RowCaption = "Sex", .ColumnCaption = "Age", .RowCaptions = New List(Of String) From {"Men", "Total"},
            .ColumnCaptions = New List(Of String) From {"Young", "Total"}}
        page.Calculations.Add("Count")
        page.Values.Add(New Double(,) {{3, 5}, {4, 9}})
        results.Add(page)
        Dim collection As IXTabResultsCollection = XTabFactory.GetResultsCollection()
        collection.Add(results)
        SyvonixCommon.AppSettings.GetInstance()(SyvonixCommon.AppSettings.eKey.PhysicalAppPath) = Folder
        Dim controller As New XTabResultController(collection)
        Dim file As String = controller.Export(results.InputKey, 0, Nothing, "a/b")
        Assert.True(file <> "", controller.LastException?.ToString())
        Assert.EndsWith("a_b.xls", file)
        Using s As New FileStream(file, FileMode.Open)
            Dim sheet As NPOI.SS.UserModel.ISheet = New NPOI.HSSF.UserModel.HSSFWorkbook(s).GetSheetAt(0)
            Assert.Equal("Sex / Age", sheet.GetRow(0).GetCell(0).StringCellValue)
            Assert.Equal("Young", sheet.GetRow(1).GetCell(2).StringCellValue)
            Assert.Equal(5.0, sheet.GetRow(2).GetCell(3).NumericCellValue)
            Assert.Equal(9.0, sheet.GetRow(3).GetCell(3).NumericCellValue)
        End Using
    End Sub

End Class
