Namespace Analysis.XTab

    ''' <summary>
    ''' The collection that XTabResultController's second constructor reads; Add is the only way
    ''' this interface offers to fill it.
    ''' </summary>
    Public Interface IXTabResultsCollection
        Inherits IEnumerable(Of IXTabResults)
        Sub Add(ByVal results As IXTabResults)
    End Interface

    Public Interface IXTabResultController
        ReadOnly Property LastException As Exception
        Function Export(ByVal pageIndex As Integer, ByVal options As IMergeOptionsExport, ByVal outputName As String) As String
        Function Export(ByVal inputKey As String, ByVal pageIndex As Integer, ByVal options As IMergeOptionsExport, ByVal outputName As String) As String
    End Interface

    Partial Public Class XTabFactory
        ''' <summary>
        ''' A List that implements IXTabResultsCollection. The interface's Add is mapped to the
        ''' private AddResults, which forwards to List.Add, so outside code sees only the
        ''' interface's Add and enumeration.
        ''' </summary>
        Private Class XTabResultsCollection
            Inherits List(Of IXTabResults)
            Implements IXTabResultsCollection
            Private Sub AddResults(ByVal results As IXTabResults) Implements IXTabResultsCollection.Add
                Add(results)
            End Sub
        End Class

        ''' <summary>
        ''' Each call returns a new, empty collection. Fill it with Add, then hand it to the
        ''' XTabResultController constructor.
        ''' </summary>
        Public Shared Function GetResultsCollection() As IXTabResultsCollection
            Return New XTabResultsCollection()
        End Function
    End Class

    ''' <summary>Writes the tables of results into an .xls of the session's temporary folder (through the xlsgen engine), a sheet
    ''' per table: caption, column responses, then per row response one line per calculation holding the computed numbers.</summary>
    Public Class XTabResultController
        Implements IXTabResultController
        ''' <summary>
        ''' Filled once by a constructor. The collection constructor copies the items with AddRange,
        ''' so results added to that collection later never reach this controller.
        ''' </summary>
        Private ReadOnly _results As New List(Of IXTabResults)
        ''' <summary>
        ''' Set by Write when an export fails. A successful export does not clear it, so it can
        ''' still hold the exception of an earlier call.
        ''' </summary>
        Public Property LastException As Exception Implements IXTabResultController.LastException

        Public Sub New(ByVal results As IXTabResults)
            _results.Add(results)
        End Sub

        Public Sub New(ByVal results As IXTabResultsCollection)
            _results.AddRange(results)
        End Sub

        ''' <summary>The page pageIndex of every result (every page when pageIndex &lt; 0); the path of the file, "" on failure.</summary>
        Public Function Export(ByVal pageIndex As Integer, ByVal options As IMergeOptionsExport, ByVal outputName As String) As String Implements IXTabResultController.Export
            Return Write(_results, pageIndex, options, outputName)
        End Function

        ''' <summary>As Export, for the results of that input key only.</summary>
        Public Function Export(ByVal inputKey As String, ByVal pageIndex As Integer, ByVal options As IMergeOptionsExport, ByVal outputName As String) As String Implements IXTabResultController.Export
            ' The filter is lazy: Where is evaluated only when Write enumerates the results.
            Return Write(_results.Where(Function(r) r.InputKey = inputKey), pageIndex, options, outputName)
        End Function

        ''' <summary>The cells of a table from (0, 0): caption, column responses, then per row response one line per calculation.</summary>
        Friend Shared Iterator Function Cells(ByVal page As XTabResultPage) As IEnumerable(Of Tuple(Of Integer, Integer, Object))
            Yield Tuple.Create(0, 0, CObj(page.RowCaption & " / " & page.ColumnCaption))
            For c As Integer = 0 To page.ColumnCaptions.Count - 1
                Yield Tuple.Create(1, c + 2, CObj(page.ColumnCaptions(c)))
            Next
            For r As Integer = 0 To page.RowCaptions.Count - 1
                For k As Integer = 0 To page.Calculations.Count - 1
                    Dim line As Integer = 2 + r * page.Calculations.Count + k
                    ' Column 0 holds the row caption only on the first line of its block; the
                    ' block's other lines leave it empty.
                    If k = 0 Then Yield Tuple.Create(line, 0, CObj(page.RowCaptions(r)))
                    Yield Tuple.Create(line, 1, CObj(page.Calculations(k)))
                    For c As Integer = 0 To page.ColumnCaptions.Count - 1
                        ' Values holds one two-dimensional array per calculation, indexed (row,
                        ' column).
                        Yield Tuple.Create(line, c + 2, CObj(page.Values(k)(r, c)))
                    Next
                Next
            Next
        End Function

        Private Function Write(ByVal results As IEnumerable(Of IXTabResults), ByVal pageIndex As Integer, ByVal options As IMergeOptionsExport, ByVal outputName As String) As String
            Try
                ' Nothing or "" becomes "Results". Every character that is invalid in a file name,
                ' and also the backslash, is turned into "_", so "Q1/Q2" gives "Q1_Q2".
                Dim name As String = String.Concat(If(outputName & "" = "", "Results", outputName).Select(Function(c) If(IO.Path.GetInvalidFileNameChars().Contains(c) OrElse c = "\"c, "_"c, c)))
                ' The temporary directory is joined with no separator, so its value must end with
                ' one.
                Dim path As String = SyvonixCommon.AppContext.GetTempDirectory() & name & ".xls"
                Dim n As Integer = 1
                ' Never overwrites a file: when Results.xls exists it tries Results_1.xls, then
                ' Results_2.xls, and so on until it finds a free name.
                While File.Exists(path)
                    path = SyvonixCommon.AppContext.GetTempDirectory() & name & "_" & n & ".xls"
                    n += 1
                End While
                Dim engine As New xlsgen.CoXlsEngineClass()
                Dim book As xlsgen.IXlsWorkbook = engine.[New](path)
                ' The index i counts pages within each result, so pageIndex 1 takes the second
                ' page of every result, and a result with a single page gives nothing. Items that
                ' are not XTabResultPage are skipped.
                For Each page As XTabResultPage In results.SelectMany(Function(r) r.Where(Function(p, i) pageIndex < 0 OrElse i = pageIndex)).OfType(Of XTabResultPage)()
                    ' Sheet names come from the running sheet count, so numbering continues across
                    ' results: Table 1, Table 2, and so on.
                    Dim sheet As xlsgen.IXlsWorksheet = book.AddWorksheet("Table " & (book.WorksheetCount + 1))
                    For Each cell As Tuple(Of Integer, Integer, Object) In Cells(page)
                        ' The +1 turns Cells' zero-based coordinates into the engine's one-based
                        ' ones. Doubles are written as numbers; captions, names and any other
                        ' value are written as labels.
                        If TypeOf cell.Item3 Is Double Then sheet.Float(cell.Item1 + 1, cell.Item2 + 1) = cell.Item3 Else sheet.Label(cell.Item1 + 1, cell.Item2 + 1) = cell.Item3
                    Next
                Next
                ' When no page matched, one empty sheet is still added so the file has a sheet.
                If book.WorksheetCount = 0 Then book.AddWorksheet("Table 1")
                book.Close()
                Return path
            Catch ex As Exception
                ' Any failure (path, engine or data) ends here. The caller gets "" and reads
                ' LastException for the cause.
                LastException = ex
                Return ""
            End Try
        End Function
    End Class

End Namespace
