Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports Analysis.Xtab
Imports Analysis.Session
Imports Analysis.UserData
Imports Analysis.SurveyData
Imports Analysis.JunctionsQuestions
Imports SyvonixSecurity.XSS

Imports SyvonixCommon
Imports SyvonixUsers


''' <summary>
''' Saves settings posted by a client form, either the cross-tab merge options or a portfolio's
''' export options, with no output built by the page itself. Page_Load sends a save request to one
''' of two routines based on a posted flag. SaveMergeOptions takes the "MergeOptions" object from
''' WebCache, overwrites every section from named request fields, and stores it back under the same
''' key. SavePortfolioSettings updates only export options, either on a stored portfolio chosen by
''' id or on settings kept in WebCache under "PortfolioMergeOptions". The request field names must
''' match those the posting form sends, because each property reads one fixed name.
''' </summary>
Public Class ProfileSettingsAsynch
    Inherits System.Web.UI.Page
    Protected WithEvents frmAsynch As System.Web.UI.HtmlControls.HtmlForm
    Protected m_nResult As Integer = 0
    Protected m_strErrorMessage As String = String.Empty
    Private m_MyUser As User = AppContext.GetUser()
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Acts only on a POST whose isSave field is exactly "true"; any other request, including a
    ''' plain GET, leaves every setting untouched. Both conditions are evaluated because And does
    ''' not short-circuit.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Request.HttpMethod = "POST" And Request.Params("isSave") = "true" Then
            ' The field name is read as spelled. Any value that Converter.ToBoolean does not read
            ' as true goes to the merge options path, so a request lacking this field saves merge
            ' options.
            If Not Converter.ToBoolean(Request.Params("isPorfolioSettings")) Then
                Me.SaveMergeOptions()
            Else
                Me.SavePortfolioSettings()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Works on the existing cached object rather than building a new one, so the "MergeOptions"
    ''' entry must already be in WebCache before this runs. Every property listed below is
    ''' overwritten on each save, so a field the form omits still replaces the earlier value with
    ''' whatever its absent value converts to.
    ''' </summary>
    Private Sub SaveMergeOptions()
        Dim mergeOptions As IMergeOptions = DirectCast(WebCache.GetValue("MergeOptions"), IMergeOptions)

        'TOTALS
        With mergeOptions.Totals
            ' Row, Question, Column and Edge totals share one pattern of three fields (isShow…,
            ' is…AtBegin, str…Caption). Adding a totals area means adding its three form fields
            ' under matching names.
            With .Row
                .Visible = RequestCleaner.Clean(Request.Params("isShowTotalRows"))
                .ShowAtBeginning = RequestCleaner.Clean(Request.Params("isTotalRowsAtBegin"))
                .Caption = RequestCleaner.Clean(Request.Params("strTotalRowsCaption"))
            End With
            With .Question
                .Visible = RequestCleaner.Clean(Request.Params("isShowTotalQuestion"))
                .ShowAtBeginning = RequestCleaner.Clean(Request.Params("isTotalQuestionAtBegin"))
                .Caption = RequestCleaner.Clean(Request.Params("strTotalQuestionCaption"))
            End With
            With .Column
                .Visible = RequestCleaner.Clean(Request.Params("isShowTotalCols"))
                .ShowAtBeginning = RequestCleaner.Clean(Request.Params("isTotalColsAtBegin"))
                .Caption = RequestCleaner.Clean(Request.Params("strTotalColsCaption"))
            End With
            With .Edge
                .Visible = RequestCleaner.Clean(Request.Params("isShowTotalEdges"))
                .ShowAtBeginning = RequestCleaner.Clean(Request.Params("isTotalEdgesAtBegin"))
                .Caption = RequestCleaner.Clean(Request.Params("strTotalEdgesCaption"))
            End With
        End With

        'Captions
        With mergeOptions.Captions
            .ShowCalculationCaptions = RequestCleaner.Clean(Request.Params("isShowCalculationCaptions"))
            .QuestionCaptionsInTheirOwnRow = RequestCleaner.Clean(Request.Params("isEmptyRowForEachQuestion"))
            .EmptyRowPerQuestion = RequestCleaner.Clean(Request.Params("isEmptyRowAfterQuestion"))
            .EmptyRowPerResponse = RequestCleaner.Clean(Request.Params("isEmptyRowAfterResponse"))
            .ShowQuestionCaptionsInRow = RequestCleaner.Clean(Request.Params("isShowQuestionCaptionInRows"))
            .ShowResponseCaptionsInRow = RequestCleaner.Clean(Request.Params("isShowResponseCaptionInRows"))
            .ShowQuestionCaptionsInColumn = RequestCleaner.Clean(Request.Params("isShowQuestionCaptionInCols"))
            .ShowQuestionCaptionsInEdge = RequestCleaner.Clean(Request.Params("isShowQuestionCaptionInEdges"))
            .ShowColumnOrderLetterForSig = RequestCleaner.Clean(Request.Params("isShowColOrderLetter"))
            .ShowColumnOrderLetterInTotal = RequestCleaner.Clean(Request.Params("isTotalOrderLetter"))
            .ShowColumnOrderLetterInEdgeTotal = RequestCleaner.Clean(Request.Params("isEdgeTotalOrderLetter"))
            .SuperposeResponses = RequestCleaner.Clean(Request.Params("isSuperposeResponse"))
            ' These three caption settings pass through CInt, so a non-numeric value raises a
            ' conversion error and the save stops before WebCache is updated. A fractional value
            ' rounds to even, for example "2.5" becomes 2 and "3.5" becomes 4.
            .QuestionCaptionTabType = CInt(RequestCleaner.Clean(Request.Params("nQuestionCaptionTabType")))
            .QuestionCaptionTitleType = CInt(RequestCleaner.Clean(Request.Params("nQuestionCaptionTitleType")))
            .QuestionCaptionSuperpositionType = CInt(RequestCleaner.Clean(Request.Params("nQuestionCaptionSuperpositionType")))
        End With

        'SUPPRESSION
        With mergeOptions.Suppressions
            ' Each axis pairs an on/off flag with an integer threshold. The threshold is converted
            ' with CInt even when Activate is false, so it must still be numeric.
            With .Row
                .Activate = RequestCleaner.Clean(Request.Params("isRowSuppression"))
                .ThresholdValue = CInt(RequestCleaner.Clean(Request.Params("nRowSupprIfCountInferior")))
            End With
            With .Column
                .Activate = RequestCleaner.Clean(Request.Params("isColSuppresion"))
                .ThresholdValue = CInt(RequestCleaner.Clean(Request.Params("nColSupprIfCountInferior")))
            End With
            With .Edge
                .Activate = RequestCleaner.Clean(Request.Params("isEdgeSuppression"))
                .ThresholdValue = CInt(RequestCleaner.Clean(Request.Params("nEdgeSupprIfCountInferior")))
            End With
            ' The form field is spelled "isUseUnwheightedDataForSuppr"; it must stay that way to
            ' match the posted name.
            .UseUnweightingData = RequestCleaner.Clean(Request.Params("isUseUnwheightedDataForSuppr"))
            .Enabled3WaySuppression = RequestCleaner.Clean(Request.Params("isUse3WaySuppression"))
        End With

        'SORTING
        With mergeOptions.Sortings
            ' Sort modes for each axis come as integers, one form field per axis, and are
            ' converted with CInt like the other n… fields.
            .Row = CInt(RequestCleaner.Clean(Request.Params("nSortRows")))
            .Column = CInt(RequestCleaner.Clean(Request.Params("nSortCols")))
            .Edge = CInt(RequestCleaner.Clean(Request.Params("nSortEdges")))
            .UseUnweightingData = RequestCleaner.Clean(Request.Params("isUseUnwheightedDataForSorts"))
        End With

        'BREAK
        With mergeOptions.Breaks
            ' Only CalculationAlignment is numeric here; every other break option is assigned
            ' straight from the cleaned field.
            .CalculationAlignment = CInt(RequestCleaner.Clean(Request.Params("nCalculationAlignment")))
            .OnePagePerQuestionInRow = RequestCleaner.Clean(Request.Params("isOnePagePerQuestionInRow"))
            .OnePagePerQuestionInColumn = RequestCleaner.Clean(Request.Params("isOnePagePerQuestionInCol"))
            .OnePagePerResponseInEdge = RequestCleaner.Clean(Request.Params("isOnePagePerResponseInEdge"))
            .BreakRowFirst = RequestCleaner.Clean(Request.Params("isBreakRowFirst"))
            .BreakAccordingToPageLayout = RequestCleaner.Clean(Request.Params("isBreakAccordingToLayout"))
            .CopyTotalRowsInBreaks = RequestCleaner.Clean(Request.Params("CopyTotalRowsWhenBreak"))
            .CopyTotalColumnInBreaks = RequestCleaner.Clean(Request.Params("CopyTotalColsWhenBreak"))
            .RunBrokenTabsIndependently = RequestCleaner.Clean(Request.Params("isBreakIntoIndependentTables"))
            .Transpose = RequestCleaner.Clean(Request.Params("isTranspose"))
            .OnePageForEveryThing = RequestCleaner.Clean(Request.Params("isOnePageForEveryThing"))
            .GroupSuperposableQuestionInRows = RequestCleaner.Clean(Request.Params("isGroupSuperposableQuestionInRows"))
            .OverwriteSubPopulation = RequestCleaner.Clean(Request.Params("isOverwriteSubPopulation"))
        End With

        'NUMBER FORMAT
        With mergeOptions.NumberFormattings
            ' The numeric suffix on each field name picks the block: 0 feeds Count, 1 feeds
            ' Percentage and 2 feeds Other, so "nDecimal1" sets Percentage.Digits. The two enable
            ' flags and the small-value threshold go through Converter instead of
            ' RequestCleaner.Clean.
            With .Count
                .Digits = RequestCleaner.Clean(Request.Params("nDecimal0"))
                .ShowPercentageSign = RequestCleaner.Clean(Request.Params("IsShowPercentage0"))
                .WrapTextWithParenthesis = RequestCleaner.Clean(Request.Params("IsWrapTextWithParenthesis0"))
                .EnableZeroReplacement = Converter.ToBoolean(Request.Params("EnableZeroReplacement0"))
                ' The replacement text field carries the prefix "m_arrReplaceZeroWith" followed by
                ' the block suffix.
                .ReplaceZeroBy = RequestCleaner.Clean(Request.Params("m_arrReplaceZeroWith0"))
                .EnableSmallReplacement = Converter.ToBoolean(Request.Params("EnableSmallReplacement0"))
                .ReplaceSmallBy = RequestCleaner.Clean(Request.Params("ReplaceSmallValue0"))
                .ReplaceSmallThreshold = Converter.ToInt(Request.Params("ReplaceSmallThreshold0"))
            End With
            With .Percentage
                .Digits = RequestCleaner.Clean(Request.Params("nDecimal1"))
                .ShowPercentageSign = RequestCleaner.Clean(Request.Params("IsShowPercentage1"))
                .WrapTextWithParenthesis = RequestCleaner.Clean(Request.Params("IsWrapTextWithParenthesis1"))
                .EnableZeroReplacement = Converter.ToBoolean(Request.Params("EnableZeroReplacement1"))
                .ReplaceZeroBy = RequestCleaner.Clean(Request.Params("m_arrReplaceZeroWith1"))
                .EnableSmallReplacement = Converter.ToBoolean(Request.Params("EnableSmallReplacement1"))
                .ReplaceSmallBy = RequestCleaner.Clean(Request.Params("ReplaceSmallValue1"))
                .ReplaceSmallThreshold = Converter.ToInt(Request.Params("ReplaceSmallThreshold1"))
            End With
            With .Other
                .Digits = RequestCleaner.Clean(Request.Params("nDecimal2"))
                .ShowPercentageSign = RequestCleaner.Clean(Request.Params("IsShowPercentage2"))
                .WrapTextWithParenthesis = RequestCleaner.Clean(Request.Params("IsWrapTextWithParenthesis2"))
                .EnableZeroReplacement = Converter.ToBoolean(Request.Params("EnableZeroReplacement2"))
                .ReplaceZeroBy = RequestCleaner.Clean(Request.Params("m_arrReplaceZeroWith2"))
                .EnableSmallReplacement = Converter.ToBoolean(Request.Params("EnableSmallReplacement2"))
                .ReplaceSmallBy = RequestCleaner.Clean(Request.Params("ReplaceSmallValue2"))
                .ReplaceSmallThreshold = Converter.ToInt(Request.Params("ReplaceSmallThreshold2"))
            End With
        End With

        'SIZE
        With mergeOptions.Sizes.Margins

            ' Margins are assigned from the cleaned field without CInt, so conversion is left to
            ' the property's own type.
            .Left = RequestCleaner.Clean(Request.Params("nMarginLeft"))
            .Right = RequestCleaner.Clean(Request.Params("nMarginRight"))
            .Top = RequestCleaner.Clean(Request.Params("nMarginTop"))
            .Bottom = RequestCleaner.Clean(Request.Params("nMarginBottom"))
        End With

        ' Title placement, minimum and maximum cell sizes for default and title cells, and uniform
        ' width or height flags are set together. Nothing here checks that a minimum does not
        ' exceed its maximum.
        With mergeOptions.Sizes
            .Title.Visible = RequestCleaner.Clean(Request.Params("isShowTitle"))
            .Title.LocationTop = RequestCleaner.Clean(Request.Params("nTitleTop"))
            .Title.Alignment = RequestCleaner.Clean(Request.Params("nTitleAlign"))
            .DefaultCells.HeightMin = RequestCleaner.Clean(Request.Params("nMinDefaultCellHeight"))
            .DefaultCells.HeightMax = RequestCleaner.Clean(Request.Params("nMaxDefaultCellHeight"))
            .DefaultCells.WidthMin = RequestCleaner.Clean(Request.Params("nMinDefaultCellWidth"))
            .DefaultCells.WidthMax = RequestCleaner.Clean(Request.Params("nMaxDefaultCellWidth"))
            .TitleCells.HeightMin = RequestCleaner.Clean(Request.Params("nMinTitleCellHeight"))
            .TitleCells.HeightMax = RequestCleaner.Clean(Request.Params("nMaxTitleCellHeight"))
            .TitleCells.WidthMin = RequestCleaner.Clean(Request.Params("nMinTitleCellWidth"))
            .TitleCells.WidthMax = RequestCleaner.Clean(Request.Params("nMaxTitleCellWidth"))
            .SameColumnsWidth = RequestCleaner.Clean(Request.Params("isColsSameWidth"))
            .SameRowsHeight = RequestCleaner.Clean(Request.Params("isRowsSameHeight"))
        End With

        'Header/Footer
        With mergeOptions.Headers
            ' The Headers section holds its own Headers and Footers objects, so these lines set
            ' mergeOptions.Headers.Headers and mergeOptions.Headers.Footers.
            .Headers.Left = RequestCleaner.Clean(Request.Params("strHeaderLeft"))
            .Headers.Center = RequestCleaner.Clean(Request.Params("strHeaderCenter"))
            .Headers.Right = RequestCleaner.Clean(Request.Params("strHeaderRight"))
            .Headers.Height = RequestCleaner.Clean(Request.Params("nHeaderHeight"))
            .Footers.Left = RequestCleaner.Clean(Request.Params("strFooterLeft"))
            .Footers.Center = RequestCleaner.Clean(Request.Params("strFooterCenter"))
            .Footers.Right = RequestCleaner.Clean(Request.Params("strFooterRight"))
            .Footers.Height = RequestCleaner.Clean(Request.Params("nFooterHeight"))
            .TopLeft = RequestCleaner.Clean(Request.Params("strTopLeftCell"))
        End With

        'EXPORT
        With mergeOptions.Export
            ' Export fields are read raw, with no RequestCleaner.Clean, and under the same names
            ' that SavePortfolioSettings reads. Renaming an export field means changing both
            ' routines.
            .ImageType = CInt(Request.Params("exportImageType"))
            .IsOneTabPerSheet = Converter.ToBoolean(Request.Params("exportOneTabPerSheet"))
            .IsSingleDocument = Converter.ToBoolean(Request.Params("exportSingleDoc"))
            .IsSummaryPage = Converter.ToBoolean(Request.Params("exportSummaryPage"))
            .SummaryNumeralResult = Request.Params("exportNumeralResult")
            .SummaryNumeralPage = Request.Params("exportNumeralPage")
            .SummaryHeader.Left = Request.Params("exportHeaderLeft")
            .SummaryHeader.Center = Request.Params("exportHeaderCenter")
            .SummaryHeader.Right = Request.Params("exportHeaderRight")
            .SummaryFooter.Left = Request.Params("exportFooterLeft")
            .SummaryFooter.Center = Request.Params("exportFooterCenter")
            .SummaryFooter.Right = Request.Params("exportFooterRight")
        End With

        'CHART
        With mergeOptions.Chart
            ' Chart paging options use their own field names (isOneChart…, isBreakChart…,
            ' isTransposeChart), separate from the table break fields above.
            .OnePagePerQuestionInRow = RequestCleaner.Clean(Request.Params("isOneChartPerQuestionInRow"))
            .OnePagePerQuestionInColumn = RequestCleaner.Clean(Request.Params("isOneChartPerQuestionInCol"))
            .BreakRowFirst = RequestCleaner.Clean(Request.Params("isBreakChartRowFirst"))
            .Transpose = RequestCleaner.Clean(Request.Params("isTransposeChart"))
        End With

        ' Writes the changed object back under the same key, so the stored entry holds the update
        ' whether GetValue returned the cached instance or a copy.
        WebCache.SetValue("MergeOptions", mergeOptions)

    End Sub
    ''' <summary>
    ''' Picks the target settings by portfolioId, updates only its export options, then either
    ''' caches or persists them depending on whether a stored portfolio was loaded.
    ''' </summary>
    Private Sub SavePortfolioSettings()
        Dim portfolio As IPortfolio = Nothing
        Dim portfolioSettings As IPortfolioSettings = Nothing

        ' Visual Basic's string comparison treats Nothing as equal to String.Empty, so a missing
        ' portfolioId takes the same path as an empty one. For example, "12" loads portfolio 12,
        ' while "0", "" or no field uses the cached settings.
        If Request.Params("portfolioId") <> String.Empty And Request.Params("portfolioId") <> "0" Then
            ' CInt raises an error if the id is not numeric, and nothing in this method catches
            ' it.
            portfolio = PortfolioFactory.GetPortfolio(CInt(Request.Params("portfolioId")))
            portfolioSettings = portfolio.Settings
        Else
            ' Settings for a portfolio that has no id yet live only in WebCache between requests.
            ' The first save with no cached entry starts from a fresh object returned by
            ' PortfolioFactory.GetPortfolioSettings.
            portfolioSettings = DirectCast(WebCache.GetValue("PortfolioMergeOptions"), IPortfolioSettings)
            If IsNothing(portfolioSettings) Then
                portfolioSettings = PortfolioFactory.GetPortfolioSettings()
            End If
        End If

        With portfolioSettings.ExportOptions
            ' Uses the same field names and conversions as the Export block in SaveMergeOptions,
            ' so the same form section can post to either path.
            .ImageType = CInt(Request.Params("exportImageType"))
            .IsOneTabPerSheet = Converter.ToBoolean(Request.Params("exportOneTabPerSheet"))
            .IsSingleDocument = Converter.ToBoolean(Request.Params("exportSingleDoc"))
            .IsSummaryPage = Converter.ToBoolean(Request.Params("exportSummaryPage"))
            .SummaryNumeralResult = Request.Params("exportNumeralResult")
            .SummaryNumeralPage = Request.Params("exportNumeralPage")
            .SummaryHeader.Left = Request.Params("exportHeaderLeft")
            .SummaryHeader.Center = Request.Params("exportHeaderCenter")
            .SummaryHeader.Right = Request.Params("exportHeaderRight")
            .SummaryFooter.Left = Request.Params("exportFooterLeft")
            .SummaryFooter.Center = Request.Params("exportFooterCenter")
            .SummaryFooter.Right = Request.Params("exportFooterRight")
        End With

        ' Without a loaded portfolio, the settings go back to the cache for a later request. A
        ' loaded portfolio is saved only when SaveToPortFolioAsynch.IsAllowed accepts its ApplyTo
        ' and CreatedBy values. Otherwise the changes made above are dropped when the request
        ' ends.
        If IsNothing(portfolio) Then
            WebCache.SetValue("PortfolioMergeOptions", portfolioSettings)
        ElseIf SaveToPortFolioAsynch.IsAllowed(portfolio.ApplyTo, portfolio.CreatedBy) Then
            portfolio.Save()
        End If

    End Sub
End Class
