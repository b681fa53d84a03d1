Imports Analysis.XTab
Imports SyvonixCommon
Imports SyvonixScripting
Imports SyvonixSurvey

''' <summary>Cross-tabs and scripts on the sample survey (counts made by hand from stubs/SurveyData/Sample.qes).</summary>
Public Class CrossTabTests

    ''' <summary>
    ''' Runs once, before the first test of the class: it lays out the sample data and opens survey
    ''' 1, which every test here reads. ExportTests forces this constructor too, so it can rely on
    ''' the same state.
    ''' </summary>
    Shared Sub New()
        TestDatabase.LayOutSample()
        AppContext.OpenSurvey(1)
    End Sub

    ''' <summary>Gender (or the given row) by region with the given calculations; the first page's values.</summary>
    Private Shared Function Run(ByVal calculations As ICalculationCollection, Optional ByVal row As Object = Nothing) As XTabResultPage
        Dim questions As IQuestionCollection = SurveyFactory.GetSurvey(1).Questions
        ' The row list is typed Object so that a calculated question can take Q1's place; If(row,
        ' ...) falls back to Q1 only when no row is given.
        WebCache.SetValue("TvwRow", New List(Of Object) From {If(row, questions.GetFromUniqueIdentifier("Q1"))})
        WebCache.SetValue("TvwCol", New List(Of IQuestion) From {questions.GetFromUniqueIdentifier("Q2")})
        WebCache.SetValue("Calculations", calculations)
        ' GetDefinitionFromWebCache builds the table from the TvwRow, TvwCol and Calculations
        ' keys, so those keys must be set before it is called.
        Dim xtab As IXTab = XTabFactory.GetXTab(XTabFactory.GetDefinitionFromWebCache())
        Assert.True(xtab.Execute())
        ' The run registers its results under their InputKey; getting the very same object back is
        ' how the site-flow test later finds a run.
        Assert.Same(xtab.Results, XTabFactory.GetResults(xtab.Results.InputKey))
        ' Only the first page is returned; each Values(k) on it holds one calculation's table of
        ' rows by columns.
        Return CType(xtab.Results(0), XTabResultPage)
    End Function

    <Fact>
    Public Sub CrossTabCountsMatchTheDataFile()
        Dim page As XTabResultPage = Run(CalculationFactory.GetDefaultCollection())
        Assert.Equal({"Male", "Female", "Total"}, page.RowCaptions)
        ' Cast flattens the 3 by 4 table row by row, with the three regions then Total as columns:
        ' Male 6+4+3=13, Female 6+9+8=23, Total 12+13+11=36.
        Assert.Equal({6.0, 4, 3, 13, 6, 9, 8, 23, 12, 13, 11, 36}, page.Values(0).Cast(Of Double)())
        ' The second default calculation gives 50 for Male in the first region: 6 of that region's
        ' 12.
        Assert.Equal(50.0, page.Values(1)(0, 0))
        Assert.True(page.GenerateOutputs())
        ' GenerateOutputs fills Output with the page's HTML, where the 50 shows with one decimal
        ' and a percent sign.
        Assert.Contains("<td>50.0%</td>", page.Output)
    End Sub

    <Fact>
    Public Sub SubPopulationAndTotalInChangeTheCounts()
        Dim calculations As ICalculationCollection = CalculationFactory.GetDefaultCollection()
        ' Subpopulation 1 on the counts leaves the Female row as before and zeroes Male, so in the
        ' sample it keeps the 23 women.
        calculations(0)(eSubCalculationIndex.CALC).Properties.SubPopulationId = 1
        ' With code 9 and subpopulation 1 on TotalIn, the base comes from that subpopulation while
        ' the cell stays unfiltered: Male in the first region is 6 * 100 / 23, about 26.09.
        calculations(1)(eSubCalculationIndex.CALC).CalculationCode = 9
        calculations(1)(eSubCalculationIndex.TotalIn).Properties.SubPopulationId = 1
        ' Update appends a third calculation because no existing one has its identifier; it counts
        ' only those over 40, 19 in the Total by Total cell.
        calculations.Update(New Calculation("Over 40", 1, eCalculationType.eQualitative) With {.Script = "age>40"})
        Dim page As XTabResultPage = Run(calculations)
        Assert.Equal(19.0, page.Values(2)(2, 3))
        Assert.Equal({0.0, 0, 0, 0, 6, 9, 8, 23, 6, 9, 8, 23}, page.Values(0).Cast(Of Double)())
        Assert.Equal(600 / 23, page.Values(1)(0, 0), 6)
    End Sub

    <Fact>
    Public Sub SubPopulationsByGuiAndByScriptFilterTheCounts()
        ' A GUI subpopulation is built from per-question selections; ToScript joins its entries
        ' with AND inside parentheses.
        Dim gui As ISubPopulation = SubPopulationFactory.GetSubPopulation()
        gui.SurveyId = 1
        gui.Type = eSubPopulationType.GUI
        gui.GUIDefinition(0).QuestionId = 3
        gui.GUIDefinition(0).SetSelections("0", "1")
        gui.GUIDefinition(1).QuestionId = 1
        gui.GUIDefinition(1).SetSelections("1", "2")
        Assert.Equal("(brands=1 AND gender=2)", gui.GUIDefinition.ToScript())
        Assert.Equal("Gender = Female", gui.GUIDefinition(1).ToString())
        ' ForceInsert stores it as new; reloading it by Id must keep the GUI type, the second
        ' entry's code selection "2" and the generated script.
        Assert.True(gui.Save(eSubPopulationSaveMethod.ForceInsert))
        Dim loaded As ISubPopulation = SubPopulationFactory.GetSubPopulation(gui.Id, False)
        Assert.Equal(eSubPopulationType.GUI, loaded.Type)
        Assert.Equal("2", loaded.GUIDefinition(1).GetEntryCodesSelection())
        Assert.Equal("(brands=1 AND gender=2)", loaded.Script)
        Dim script As ISubPopulation = SubPopulationFactory.GetSubPopulation()
        script.SurveyId = 1
        ' A subpopulation given only a script; Save assigns the Id used below.
        script.Script = "NOT region=1 AND age<=40"
        Assert.True(script.Save(eSubPopulationSaveMethod.Save))
        Dim calculations As ICalculationCollection = CalculationFactory.GetDefaultCollection()
        ' The counts are filtered by the GUI subpopulation (brands 1 and female): Male is zero,
        ' Female 4+7+6=17.
        calculations(0)(eSubCalculationIndex.CALC).Properties.SubPopulationId = gui.Id
        ' Code 1 turns the second calculation into a count as well, filtered by the script: the
        ' first region's column is zero, then Male 3+1=4, Female 4+5=9, Total 7+6=13.
        calculations(1)(eSubCalculationIndex.CALC).CalculationCode = 1
        calculations(1)(eSubCalculationIndex.CALC).Properties.SubPopulationId = script.Id
        Dim page As XTabResultPage = Run(calculations)
        Assert.Equal({0.0, 0, 0, 0, 4, 7, 6, 17, 4, 7, 6, 17}, page.Values(0).Cast(Of Double)())
        Assert.Equal({0.0, 3, 1, 4, 0, 4, 5, 9, 0, 7, 6, 13}, page.Values(1).Cast(Of Double)())
    End Sub

    <Fact>
    Public Sub CalculatedQuestionAndResponseAreCrossed()
        Dim question As ICalculatedQuestion = CalculatedQuestionFactory.GetCalculatedQuestion()
        question.Name = "Age band"
        question.SurveyId = 1
        ' A Multiple calculated question whose responses are scripts; each response becomes a row
        ' of the table.
        question.Type = eCalculatedQuestionType.Multiple
        question.Responses.Add(CalculatedQuestionFactory.GetResponse("Up to 40", "age<=40"))
        question.Responses.Add(CalculatedQuestionFactory.GetResponse("Over 40", "age>40"))
        Assert.True(question.Save())
        ' The question is reloaded by Id before it is passed as the row, so the saved responses
        ' are what gets crossed.
        Dim page As XTabResultPage = Run(CalculationFactory.GetDefaultCollection(), CalculatedQuestionFactory.GetCalculatedQuestion(question.Id, False))
        Assert.Equal({"Up to 40", "Over 40", "Total"}, page.RowCaptions)
        ' The two bands split all 36 respondents, 4+7+6=17 up to 40 and 8+6+5=19 over it, so the
        ' Total row matches the gender table's.
        Assert.Equal({4.0, 7, 6, 17, 8, 6, 5, 19, 12, 13, 11, 36}, page.Values(0).Cast(Of Double)())
        ' The cache still holds the row, column and calculations that Run set, so this rebuilds
        ' the same definition, which is then edited before running.
        Dim definition As IXTabDefinition = XTabFactory.GetDefinitionFromWebCache()
        ' The semicolon lists codes, so "region=1;2" joins the first two regions into a new column
        ' at index 3.
        definition.Columns(0).Responses.Add(New XTabResponse With {.Caption = "North or South", .Script = "region=1;2"})
        Dim xtab As IXTab = XTabFactory.GetXTab(definition)
        Assert.True(xtab.Execute())
        ' Over 40 in that column is 8+6=14, the sum of the band's first two region cells.
        Assert.Equal(14.0, CType(xtab.Results(0), XTabResultPage).Values(0)(1, 3))
        ' The edited definition is written to a file; the only check is that the file is not
        ' empty.
        XTabFactory.SaveDefinition(definition, TestDatabase.Folder & "xDef.bin")
        Assert.True(New FileInfo(TestDatabase.Folder & "xDef.bin").Length > 0)
    End Sub

    <Fact>
    Public Sub WeightingGivesEachResponseOfItsQuestionAnEqualShare()
        Dim calculations As ICalculationCollection = CalculationFactory.GetDefaultCollection()
        ' Weighting 1 on the counts makes each gender total 18, half of 36.
        calculations(0)(eSubCalculationIndex.CALC).Properties.WeightingId = 1
        Dim page As XTabResultPage = Run(calculations)
        Assert.Equal(18.0, page.Values(0)(0, 3), 6)
        Assert.Equal(18.0, page.Values(0)(1, 3), 6)
        ' Each Male respondent then weighs 18/13, so the first region's 6 men count as 6*18/13,
        ' about 8.31.
        Assert.Equal(6 * 18 / 13.0, page.Values(0)(0, 0), 6)
    End Sub

    <Fact>
    Public Sub CalculationsAndOptionsKeepTheirRules()
        Dim calculations As ICalculationCollection = CalculationFactory.GetDefaultCollection()
        ' Insert puts the new calculation before the one given, so it takes index 1 and the former
        ' second calculation moves to 2.
        Dim added As ICalculation = CalculationFactory.GetCalculation(eCalculationStructure.Cross)
        calculations.Insert(calculations(1), added)
        Assert.Same(added, calculations(1))
        Dim copy As ICalculation = CalculationFactory.GetCalculation(eCalculationStructure.Flat)
        ' Update adds a calculation whose identifier is new: the two defaults, the inserted one
        ' and this one make 4.
        calculations.Update(copy)
        Assert.Equal(4, calculations.Count)
        Assert.Same(added, calculations.GetFromUniqueIdentifier(added.UniqueIdentifier))
        Dim options As New MergeOptions()
        options.NumberFormattings.Count.EnableZeroReplacement = True
        options.Headers.TopLeft = "Top"
        Dim doc As New Xml.XmlDocument()
        ' ToXml and GetMergeOptions round-trip the options, keeping the header text and the zero
        ' replacement for counts.
        doc.LoadXml(options.ToXml())
        Dim copied As IMergeOptions = MergeOptionsFactory.GetMergeOptions(doc.DocumentElement)
        Assert.Equal("Top", copied.Headers.TopLeft)
        ' With zero replacement on, a zero count prints as "-".
        Assert.Equal("-", copied.NumberFormattings.Count.Format(0))
        ' With two digits, a percent sign and parentheses, 12.345 is expected as (12.35%).
        Assert.Equal("(12.35%)", New NumberFormatOptions With {.Digits = 2, .ShowPercentageSign = True, .WrapTextWithParenthesis = True}.Format(12.345))
        ' 3 is under the threshold of 5, so it is replaced by "*".
        Assert.Equal("*", New NumberFormatOptions With {.EnableSmallReplacement = True, .ReplaceSmallThreshold = 5}.Format(3))
    End Sub

    <Fact>
    Public Sub ScriptErrorTellsItsPosition()
        ' Compile returns False on an error and keeps the error, with its place in the text, in
        ' LastException.
        Dim compiler As IScriptCompiler = ScriptCompilerFactory.GetDefaultSyvonixScriptCompiler(1)
        Assert.True(compiler.Compile("age > 40 AND NOT (brands = 2;3)"))
        Assert.Equal(5, compiler.Result)
        Assert.False(compiler.Compile("gender=2 AND colour=1"))
        ' Start is zero-based: the error covers "colour", which begins at character 13 of
        ' "gender=2 AND colour=1" and is 6 long.
        Assert.Equal(13, compiler.LastException.Start)
        Assert.Equal(6, compiler.LastException.Length)
        Assert.False(compiler.Compile("(gender=2"))
        ' With the closing parenthesis missing, the error sits at 9, just past the end of the
        ' 9-character text.
        Assert.Equal(9, compiler.LastException.Start)
    End Sub

    <Fact>
    Public Sub SettingsSetIsSavedLoadedAndDeleted()
        ' Id 0 gives a new, unsaved settings set.
        Dim settings As IXTabSettings = XTabSettingsFactory.GetSettings(0)
        settings.Name = "Mine"
        settings.MergeOptions.Totals.Row.Caption = "All"
        settings.Calculations = CalculationFactory.GetStandardCollection()
        Assert.True(settings.Save())
        Dim loaded As IXTabSettings = XTabSettingsFactory.GetSettings(settings.Id)
        Assert.Equal("All", loaded.MergeOptions.Totals.Row.Caption)
        ' The set comes back with the standard collection's 9 calculations.
        Assert.Equal(9, loaded.Calculations.Count)
        Assert.True(loaded.Delete())
        ' Once the set is deleted, asking for its Id gives Nothing.
        Assert.Null(XTabSettingsFactory.GetSettings(settings.Id))
    End Sub

    ''' <summary>The set that the user made his default (AsynchProfileSettings) is the one an opened survey takes; others keep set 1.</summary>
    <Fact>
    Public Sub OpenedSurveyTakesTheUsersDefaultSettingsSet()
        Dim analyst As New SyvonixUsers.User(2)
        ' Before the user picks a set, set 1 is the default.
        Assert.Equal(1, XTabSettingsFactory.GetDefaultSettings(1, analyst).Id)
        Dim mine As IXTabSettings = XTabSettingsFactory.GetSettings(0)
        mine.Name = "Analyst's"
        mine.ApplyTo = 1
        mine.MergeOptions.Totals.Row.Caption = "Sum"
        Assert.True(mine.Save())
        ' The user's own settings for survey 1 point at the new set by its Id.
        Dim own As ISurveySettings = SurveySettingsFactory.GetByUser(1, analyst).UserSettings
        own.SettingsId = mine.Id
        Assert.True(own.Save())
        ' The user's default is now that set, recognised by its "Sum" caption, while user 3, who
        ' saved no choice, still gets set 1.
        Assert.Equal("Sum", XTabSettingsFactory.GetDefaultSettings(1, analyst).MergeOptions.Totals.Row.Caption)
        Assert.Equal(1, XTabSettingsFactory.GetDefaultSettings(1, New SyvonixUsers.User(3)).Id)
    End Sub

    ''' <summary>Age (numeric, no responses) by region: counts, then mean, standard deviation, minimum and maximum of the ages (hand count of Sample.qes).</summary>
    <Fact>
    Public Sub NumericQuestionGivesTheStatisticsOfItsValues()
        Dim calculations As New CalculationCollection()
        ' Keeps the count calculation (code 1) and the numeric ones, in the standard collection's
        ' order.
        calculations.AddRange(CalculationFactory.GetStandardCollection().Where(Function(c) c(eSubCalculationIndex.CALC).CalculationCode = 1 OrElse c.GetCalculationType() = eCalculationType.eNumeric))
        Dim page As XTabResultPage = Run(calculations, SurveyFactory.GetSurvey(1).Questions.GetFromUniqueIdentifier("Q4"))
        Assert.Equal({"Age", "Total"}, page.RowCaptions)
        ' row(k) reads calculation k's single row across the three regions and Total, rounded to 4
        ' places to match the literals.
        Dim row = Function(k As Integer) Enumerable.Range(0, 4).Select(Function(c) Math.Round(page.Values(k)(0, c), 4)).ToArray()
        Assert.Equal({12.0, 13, 11, 36}, row(0))
        ' The Total mean weights the regions by their counts: (524+562+398)/36 = 1484/36 =
        ' 41.2222, where the sums are 12*43.6667, 13*43.2308 and 11*36.1818.
        Assert.Equal({43.6667, 43.2308, 36.1818, 41.2222}, row(1))
        Assert.Equal({16.1771, 16.3256, 13.482, 15.3978}, row(2))
        ' The Total minimum and maximum are the extremes over the regions: 18 and 68.
        Assert.Equal({18.0, 22, 18, 18}, row(3))
        Assert.Equal({65.0, 68, 67, 68}, row(4))
    End Sub

    ''' <summary>The site's flow: a survey opened with the default table settings, questions sent to the row and column trees, the run found by the result index and its page written where the index shows it.</summary>
    <Fact>
    Public Sub OpenedSurveyRunsTheTreesQuestionsIntoTheResultIndex()
        AppContext.OpenSurvey(1)
        ' Set 1, the default set, supplies the merge options and calculations that the cache holds
        ' for the opened survey.
        Dim defaults As IXTabSettings = XTabSettingsFactory.GetSettings(1)
        WebCache.SetValue("MergeOptions", defaults.MergeOptions)
        WebCache.SetValue("Calculations", defaults.Calculations)
        For Each tree As String() In {New String() {"TvwRow", "1"}, New String() {"TvwCol", "2"}}
            Dim question As IQuestion = QuestionFactory.GetQuestion()
            ' Question ids 1 and 2 are loaded by Refresh, and each is put alone in a collection
            ' under its tree's key.
            question.Id = CInt(tree(1))
            question.Refresh()
            Dim questions As IQuestionCollection = QuestionFactory.GetCollection()
            questions.Add(question)
            WebCache.SetValue(tree(0), questions)
        Next
        ' The column question, read back from the cache, must have the Single type.
        Assert.Equal(eQuestionType.Single, CType(WebCache.GetValue("TvwCol"), IQuestionCollection)(0).Type)
        Dim xtab As IXTab = XTabFactory.GetXTab(XTabFactory.GetDefinitionFromWebCache())
        Assert.True(xtab.Execute())
        ' The run is found again by its InputKey, as the site's result index finds it.
        Dim results As IXTabResults = XTabFactory.GetResults(xtab.Results.InputKey)
        Assert.Equal(1, results.Count)
        ' GenerateOutputs writes each page as a file under the results' OutputKey in the temp
        ' directory.
        Assert.True(results.Item(0).GenerateOutputs())
        ' The path's backslashes become the platform's separator; page 0 must hold the first row's
        ' counts, those of Male in the cross-tab above.
        Assert.Contains("<td>6</td><td>4</td><td>3</td><td>13</td>", File.ReadAllText((AppContext.GetTempDirectory() & results.OutputKey & "\0.html").Replace("\"c, Path.DirectorySeparatorChar)))
    End Sub

    ''' <summary>The open answers of the sample's comment question (32 interviews answered it): a page of the template and the zip.</summary>
    <Fact>
    Public Sub OpenAnswersArePagedIntoTheTemplateAndZipped()
        Dim question As IQuestion = QuestionFactory.GetQuestion()
        question.Key = "Q5"
        ' The question is found by its key, and Refresh fills it in, including its type.
        question.Refresh()
        Assert.Equal(eQuestionType.Open, question.Type)
        Dim folder As String = Path.Combine(TestDatabase.Folder, "open") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        ' The template's [TITLE] and [BODY] receive the question's caption and a table of its
        ' answers; the pages and the zip go to the folder.
        Dim generator As Analysis.OpenEnded.IOpenEndedGenerator = Analysis.OpenEnded.OpenEndedGeneratorFactory.GetHTMLGenerator(question, -1, folder, 20, "<h1>[TITLE]</h1>[BODY]")
        Assert.True(generator.Generate())
        Assert.Equal(32, generator.ResponseCount)
        ' The first page starts with the title and the first answer.
        Assert.StartsWith("<h1>Comment</h1><table><tr><td>Too long</td></tr>", File.ReadAllText(folder & "o0.htm"))
        ' The second page links to the first as "1" and shows its own number, 2, without a link.
        Assert.Contains("<a href=""o0.htm"">1</a> 2", File.ReadAllText(folder & "o1.htm"))
        Assert.True(File.Exists(folder & "comment.zip"))
    End Sub

End Class
