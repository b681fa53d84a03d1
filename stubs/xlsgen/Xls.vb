' Stands in for the xlsgen COM Excel engine (ProgId xlsgen.CoXlsEngine): the members the site calls,
' handing the .xls work to NPOI's HSSF. Rows and columns are 1-based as in xlsgen.

Public Class CoXlsEngineClass

    ''' <summary>A new workbook, written to path by Close.</summary>
    Public Function [New](ByVal path As String) As IXlsWorkbook
        Return New IXlsWorkbook(New HSSFWorkbook(), path)
    End Function

    ''' <summary>The workbook in source; Close writes it to target.</summary>
    Public Function Open(ByVal source As String, ByVal target As String) As IXlsWorkbook
        Using s As New FileStream(source, FileMode.Open, FileAccess.Read)
            Return New IXlsWorkbook(New HSSFWorkbook(s), target)
        End Using
    End Function

End Class

Public Class IXlsWorkbook
    Friend ReadOnly Book As HSSFWorkbook
    Private ReadOnly _path As String

    Friend Sub New(ByVal book As HSSFWorkbook, ByVal path As String)
        Me.Book = book
        _path = path
    End Sub

    Public Function AddWorksheet(ByVal name As String) As IXlsWorksheet
        Return New IXlsWorksheet(Me, Book.CreateSheet(name))
    End Function

    Public ReadOnly Property WorksheetCount As Integer
        Get
            Return Book.NumberOfSheets
        End Get
    End Property

    Public Function WorksheetByIndex(ByVal index As Integer) As IXlsWorksheet
        Return New IXlsWorksheet(Me, Book.GetSheetAt(index - 1))
    End Function

    Public Sub Close()
        Using s As New FileStream(_path, FileMode.Create)
            Book.Write(s)
        End Using
    End Sub
End Class

Public Class IXlsWorksheet
    Private ReadOnly _book As IXlsWorkbook
    Private ReadOnly _sheet As ISheet
    Friend CurrentStyle As ICellStyle

    Friend Sub New(ByVal book As IXlsWorkbook, ByVal sheet As ISheet)
        _book = book
        _sheet = sheet
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return _sheet.SheetName
        End Get
    End Property

    Public Function NewStyle() As IXlsStyle
        Return New IXlsStyle(_book.Book, Me)
    End Function

    Private Function Cell(ByVal row As Integer, ByVal col As Integer, ByVal create As Boolean) As ICell
        Dim r As IRow = If(_sheet.GetRow(row - 1), If(create, _sheet.CreateRow(row - 1), Nothing))
        If r Is Nothing Then Return Nothing
        Dim c As ICell = If(r.GetCell(col - 1), If(create, r.CreateCell(col - 1), Nothing))
        If create AndAlso CurrentStyle IsNot Nothing Then c.CellStyle = CurrentStyle
        Return c
    End Function

    ''' <summary>The text of any cell ("" when empty); set, a text cell.</summary>
    Public Property Label(ByVal row As Integer, ByVal col As Integer) As String
        Get
            Dim c As ICell = Cell(row, col, False)
            Return If(c Is Nothing, "", c.ToString())
        End Get
        Set(ByVal value As String)
            Cell(row, col, True).SetCellValue(value)
        End Set
    End Property

    Public Property Number(ByVal row As Integer, ByVal col As Integer) As Integer
        Get
            Return CInt(Val(Label(row, col)))
        End Get
        Set(ByVal value As Integer)
            Cell(row, col, True).SetCellValue(value)
        End Set
    End Property

    Public WriteOnly Property Float(ByVal row As Integer, ByVal col As Integer) As Double
        Set(ByVal value As Double)
            Cell(row, col, True).SetCellValue(value)
        End Set
    End Property

    Public WriteOnly Property [Date](ByVal row As Integer, ByVal col As Integer) As String
        Set(ByVal value As String)
            ' A date written here is stored only as plain text in a text cell, unlike xlsgen,
            ' whose Date property writes the string as a date value.
            Label(row, col) = value
        End Set
    End Property

    ''' <summary>Width of a column, in characters.</summary>
    Public WriteOnly Property ColWidth(ByVal col As Integer) As Integer
        Set(ByVal value As Integer)
            _sheet.SetColumnWidth(col - 1, value * 256)
        End Set
    End Property

    Public ReadOnly Property Columns(ByVal range As String) As IXlsRange
        Get
            Return New IXlsRange(_sheet, range)
        End Get
    End Property

    Public Function NewRange(ByVal range As String) As IXlsRange
        Return New IXlsRange(_sheet, range)
    End Function

    Public Function AreaToRangeR1C1(ByVal row1 As Integer, ByVal col1 As Integer, ByVal row2 As Integer, ByVal col2 As Integer) As String
        Return "R" & row1 & "C" & col1 & ":R" & row2 & "C" & col2
    End Function
End Class

''' <summary>A range given as "A1:B4" or "R1C1:R4C2".</summary>
Public Class IXlsRange
    Private ReadOnly _sheet As ISheet
    Private ReadOnly _area As NPOI.SS.Util.CellRangeAddress

    Friend Sub New(ByVal sheet As ISheet, ByVal range As String)
        _sheet = sheet
        Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(range, "^R(\d+)C(\d+):R(\d+)C(\d+)$")
        _area = If(m.Success, New NPOI.SS.Util.CellRangeAddress(CInt(m.Groups(1).Value) - 1, CInt(m.Groups(3).Value) - 1, CInt(m.Groups(2).Value) - 1, CInt(m.Groups(4).Value) - 1), NPOI.SS.Util.CellRangeAddress.ValueOf(range))
    End Sub

    ''' <summary>Widens the columns to their longest text.</summary>
    Public WriteOnly Property AutoFit As Boolean
        Set(ByVal value As Boolean)
            For col As Integer = _area.FirstColumn To _area.LastColumn
                Dim width As Integer = 8
                For r As Integer = _sheet.FirstRowNum To _sheet.LastRowNum
                    Dim c As ICell = If(_sheet.GetRow(r) Is Nothing, Nothing, _sheet.GetRow(r).GetCell(col))
                    If c IsNot Nothing Then width = Math.Max(width, c.ToString().Length + 1)
                Next
                If value Then _sheet.SetColumnWidth(col, Math.Min(width, 255) * 256)
            Next
        End Set
    End Property

    Public Sub NewMergedCells()
        _sheet.AddMergedRegion(_area)
    End Sub
End Class

''' <summary>A cell style; Apply makes it the style of the next cells written on its worksheet.</summary>
Public Class IXlsStyle
    Private ReadOnly _book As HSSFWorkbook
    Private ReadOnly _sheet As IXlsWorksheet
    Private _style As ICellStyle
    Public ReadOnly Font As New IXlsFont()
    Public ReadOnly Pattern As New IXlsPattern()

    Friend Sub New(ByVal book As HSSFWorkbook, ByVal sheet As IXlsWorksheet)
        _book = book
        _sheet = sheet
    End Sub

    Private Function PaletteIndex(ByVal argb As Integer) As Short
        Dim c As System.Drawing.Color = System.Drawing.Color.FromArgb(argb)
        Return _book.GetCustomPalette().FindSimilarColor(c.R, c.G, c.B).Indexed
    End Function

    Public Sub Apply()
        If _style Is Nothing Then
            _style = _book.CreateCellStyle()
            Dim f As IFont = _book.CreateFont()
            f.IsBold = Font.Bold
            f.IsItalic = Font.Italic
            If Font.Color <> 0 Then f.Color = PaletteIndex(Font.Color)
            _style.SetFont(f)
            If Pattern.BackgroundColor <> 0 Then
                _style.FillForegroundColor = PaletteIndex(Pattern.BackgroundColor)
                _style.FillPattern = FillPattern.SolidForeground
            End If
        End If
        _sheet.CurrentStyle = _style
    End Sub
End Class

Public Class IXlsFont
    Public Property Bold As Boolean
    Public Property Italic As Boolean
    Public Property Color As Integer
End Class

Public Class IXlsPattern
    Public Property BackgroundColor As Integer
End Class
