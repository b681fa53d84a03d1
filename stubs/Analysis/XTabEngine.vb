' Stands in for the analysis server (BrisaTecServer.exe): computes the cross-tabs of a definition from the survey's
' interviews (SurveyDataFile): per calculation the counts, column, row and total percentages, "total in"
' percentages and the mean, standard deviation (n - 1), minimum and maximum of the numeric question's values (the row
' question's, or the column's when only it is numeric), on the interviews that the calculation's script (if any),
' sub-population and universe select, with the weighting and the totals applied.
' The data files hold no weights: a weighting "... by <question>" gives each response of that question an equal share.
Imports SyvonixScripting
Imports SyvonixSurvey
Imports SyvonixSurvey.Data

Namespace Analysis.XTab

    ''' <summary>One table: the responses of a row question (then Total) by those of a column question (then Total), per calculation.</summary>
    <Serializable> Public Class XTabResultPage
        Implements IXTabResultPage
        Public RowCaption, ColumnCaption As String
        Public RowCaptions, ColumnCaptions As List(Of String)
        Public Calculations As New List(Of String)
        Public Formats As New List(Of NumberFormatOptions)
        ''' <summary>Values(calculation)(row, column), Total last.</summary>
        Public Values As New List(Of Double(,))
        Public Property Output As String = "" Implements IXTabResultPage.Output
        Public ReadOnly Property Type As eXTabResultType Implements IXTabResultPage.Type
        Public Property Context As IXTabResultContext Implements IXTabResultPage.Context
        ''' <summary>The output key of the results: GenerateOutputs writes the page to temp\{key}\{index}.html.</summary>
        Public Key As String

        Public Function GenerateOutputs() As Boolean Implements IXTabResultPage.GenerateOutputs
            Dim html As New Text.StringBuilder("<table class=""XTab""><tr><th>" & Web.HttpUtility.HtmlEncode(RowCaption) & " / " & Web.HttpUtility.HtmlEncode(ColumnCaption) & "</th><th></th>")
            For Each c As String In ColumnCaptions
                html.Append("<th>" & Web.HttpUtility.HtmlEncode(c) & "</th>")
            Next
            For r As Integer = 0 To RowCaptions.Count - 1
                For k As Integer = 0 To Calculations.Count - 1
                    html.Append("<tr><th>" & If(k = 0, Web.HttpUtility.HtmlEncode(RowCaptions(r)), "") & "</th><td>" & Web.HttpUtility.HtmlEncode(Calculations(k)) & "</td>")
                    For c As Integer = 0 To ColumnCaptions.Count - 1
                        html.Append("<td>" & Formats(k).Format(Values(k)(r, c)) & "</td>")
                    Next
                    html.Append("</tr>")
                Next
            Next
            Output = html.Append("</table>").ToString()
            Dim folder As String = (SyvonixCommon.AppContext.GetTempDirectory() & Key & "\").Replace("\"c, Path.DirectorySeparatorChar)
            Directory.CreateDirectory(folder)
            File.WriteAllText(folder & (Context.CurrentPage - 1) & ".html", "<meta charset=""utf-8"">" & Output)
            Return True
        End Function
    End Class

    Public Class XTabEngine

        Public Shared Function Compute(ByVal definition As IXTabDefinition) As XTabResults
            Dim data As SurveyDataFile = ScriptCompilerFactory.SurveyData(definition.SurveyId)
            Dim engine As New ScriptEngine(data)
            Dim options As IMergeOptions = definition.MergeOptions
            Dim results As New XTabResults()
            For Each row As XTabQuestion In definition.Rows
                For Each col As XTabQuestion In definition.Columns
                    Dim page As New XTabResultPage With {.Key = results.OutputKey, .RowCaption = row.Caption, .ColumnCaption = col.Caption, .Context = New XTabResultContext With {.CurrentPage = results.Count + 1, .Title = row.Caption & " / " & col.Caption},
                        .RowCaptions = row.Responses.Select(Function(r) r.Caption).Concat({options.Totals.Row.Caption}).ToList(),
                        .ColumnCaptions = col.Responses.Select(Function(r) r.Caption).Concat({options.Totals.Column.Caption}).ToList()}
                    Dim rowTests As List(Of Func(Of String(), Boolean)) = Tests(engine, data, row)
                    Dim colTests As List(Of Func(Of String(), Boolean)) = Tests(engine, data, col)
                    For Each calc As ICalculation In definition.Calculations.Where(Function(c) c.IsCrossTab AndAlso Not c.IsHidden)
                        Dim code As Integer = calc(eSubCalculationIndex.CALC).CalculationCode
                        Dim counts As Double(,) = CountsOf(data, engine, definition, calc(eSubCalculationIndex.CALC).Properties, rowTests, colTests, calc.Script, code, ValuesOf(data, row, col))
                        Dim baseTotal As Double = If(code = 9, CountsOf(data, engine, definition, calc(eSubCalculationIndex.TotalIn).Properties, rowTests, colTests)(rowTests.Count - 1, colTests.Count - 1), 0)
                        Dim values(rowTests.Count - 1, colTests.Count - 1) As Double
                        For r As Integer = 0 To rowTests.Count - 1
                            For c As Integer = 0 To colTests.Count - 1
                                Dim base As Double = If(code = 2, counts(rowTests.Count - 1, c), If(code = 3, counts(r, colTests.Count - 1), If(code = 4, counts(rowTests.Count - 1, colTests.Count - 1), baseTotal)))
                                values(r, c) = If(code = 1 OrElse IsStatistic(code), counts(r, c), If(base = 0, 0, counts(r, c) * 100 / base))
                            Next
                        Next
                        page.Calculations.Add(calc.Name)
                        page.Formats.Add(If(code = 1, options.NumberFormattings.Count, If(IsStatistic(code), options.NumberFormattings.Other, options.NumberFormattings.Percentage)))
                        page.Values.Add(values)
                    Next
                    If Not options.Totals.Row.Visible Then Remove(page, True)
                    If Not options.Totals.Column.Visible Then Remove(page, False)
                    results.Add(page)
                Next
            Next
            Return results
        End Function

        ''' <summary>Whether an interview falls in each response of a question, then in any of them (the total).</summary>
        Private Shared Function Tests(ByVal engine As ScriptEngine, ByVal data As SurveyDataFile, ByVal question As XTabQuestion) As List(Of Func(Of String(), Boolean))
            Dim index As Integer = data.Questions.FindIndex(Function(q) q.Shortcut = question.Shortcut) + 1
            Dim list As New List(Of Func(Of String(), Boolean))
            For Each response As XTabResponse In question.Responses
                Dim value As Double = response.Value
                If response.Script <> "" Then
                    Dim f As Func(Of String(), Object) = engine.Parse(response.Script)
                    list.Add(Function(i) ScriptEngine.IsTrue(f(i)))
                Else
                    list.Add(Function(i) index > 0 AndAlso index < i.Length AndAlso i(index).Split(";"c).Any(Function(v) v <> "" AndAlso (Double.IsNaN(value) OrElse Val(v) = value)))
                End If
            Next
            Dim all As List(Of Func(Of String(), Boolean)) = list.ToList()
            list.Add(Function(i) all.Any(Function(t) t(i)))
            Return list
        End Function

        ''' <summary>Calculations 5 to 8: mean, standard deviation, minimum, maximum.</summary>
        Private Shared Function IsStatistic(ByVal code As Integer) As Boolean
            Return code >= 5 AndAlso code <= 8
        End Function

        ''' <summary>The values of an interview that numeric calculations take: the row question's, or the column question's when only it is numeric.</summary>
        Private Shared Function ValuesOf(ByVal data As SurveyDataFile, ByVal row As XTabQuestion, ByVal col As XTabQuestion) As Func(Of String(), Double())
            Dim numeric As Func(Of XTabQuestion, Boolean) = Function(q) data.Questions.Any(Function(d) d.Shortcut = q.Shortcut AndAlso d.Type = "numeric")
            Dim shortcut As String = If(numeric(col) AndAlso Not numeric(row), col.Shortcut, row.Shortcut)
            Dim index As Integer = data.Questions.FindIndex(Function(q) q.Shortcut = shortcut) + 1
            Return Function(i) If(index > 0 AndAlso index < i.Length, i(index).Split(";"c).Where(Function(v) v <> "").Select(Function(v) Val(v)).ToArray(), New Double() {})
        End Function

        ''' <summary>Per row response and column response, the weighted count of the interviews, or for a numeric calculation
        ''' (code 5 to 8) that statistic of their values.</summary>
        Private Shared Function CountsOf(ByVal data As SurveyDataFile, ByVal engine As ScriptEngine, ByVal definition As IXTabDefinition, ByVal properties As CalculationProperties,
                                       ByVal rows As List(Of Func(Of String(), Boolean)), ByVal cols As List(Of Func(Of String(), Boolean)), Optional ByVal script As String = "",
                                       Optional ByVal code As Integer = 1, Optional ByVal values As Func(Of String(), Double()) = Nothing) As Double(,)
            Dim filters As New List(Of Func(Of String(), Object))
            If script <> "" Then filters.Add(engine.Parse(script))
            For Each id As Integer In {If(properties.SubPopulationId > 0, properties.SubPopulationId, definition.SubPopulationId)}.Where(Function(x) x > 0)
                Dim subPopulation As ISubPopulation = SubPopulationFactory.GetSubPopulation(id, False)
                If subPopulation IsNot Nothing AndAlso subPopulation.Script <> "" Then filters.Add(engine.Parse(subPopulation.Script))
            Next
            Dim universe As String = If(properties.UniverseId > 0, UniverseFactoty.GetUniverse(properties.UniverseId).Script, "")
            If universe <> "" Then filters.Add(engine.Parse(universe))
            Dim weight As Func(Of String(), Double) = WeightOf(data, If(properties.WeightingId > 0, properties.WeightingId, definition.WeightingId))
            Dim counts(rows.Count - 1, cols.Count - 1) As Double
            Dim samples(rows.Count - 1, cols.Count - 1) As List(Of Double())
            For Each interview As String() In data.Interviews.Where(Function(i) filters.All(Function(f) ScriptEngine.IsTrue(f(i))))
                For r As Integer = 0 To rows.Count - 1
                    If Not rows(r)(interview) Then Continue For
                    For c As Integer = 0 To cols.Count - 1
                        If Not cols(c)(interview) Then Continue For
                        counts(r, c) += weight(interview)
                        If Not IsStatistic(code) Then Continue For
                        If samples(r, c) Is Nothing Then samples(r, c) = New List(Of Double())
                        samples(r, c).AddRange(values(interview).Select(Function(v) {v, weight(interview)}))
                    Next
                Next
            Next
            If Not IsStatistic(code) Then Return counts
            For r As Integer = 0 To rows.Count - 1
                For c As Integer = 0 To cols.Count - 1
                    counts(r, c) = Statistic(code, If(samples(r, c), New List(Of Double())))
                Next
            Next
            Return counts
        End Function

        ''' <summary>The weighted mean (5), standard deviation (6, on n - 1), minimum (7) or maximum (8) of {value, weight} pairs; 0 for none.</summary>
        Private Shared Function Statistic(ByVal code As Integer, ByVal samples As List(Of Double())) As Double
            If samples.Count = 0 Then Return 0
            Dim total As Double = samples.Sum(Function(s) s(1))
            Dim mean As Double = samples.Sum(Function(s) s(0) * s(1)) / total
            Select Case code
                Case 5 : Return mean
                Case 6 : Return If(total <= 1, 0, Math.Sqrt(samples.Sum(Function(s) s(1) * (s(0) - mean) ^ 2) / (total - 1)))
                Case 7 : Return samples.Min(Function(s) s(0))
                Case Else : Return samples.Max(Function(s) s(0))
            End Select
        End Function

        Private Shared Function WeightOf(ByVal data As SurveyDataFile, ByVal weightingId As Integer) As Func(Of String(), Double)
            Dim weighting As IWeighting = If(weightingId > 0, WeightingFactory.GetWeighting(weightingId), Nothing)
            Dim item As DataItem = If(weighting Is Nothing, Nothing, data.Weightings.FirstOrDefault(Function(w) w.Id = weighting.IdFromSurveyFile))
            Dim index As Integer = If(item Is Nothing, -1, data.Questions.FindIndex(Function(q) item.Name.EndsWith(" " & q.Shortcut, StringComparison.OrdinalIgnoreCase)))
            If index < 0 Then Return Function(i) 1.0
            Dim groups As Dictionary(Of String, Integer) = data.Interviews.GroupBy(Function(i) i(index + 1)).ToDictionary(Function(g) g.Key, Function(g) g.Count())
            Return Function(i) data.Interviews.Count / groups.Count / groups(i(index + 1))
        End Function

        Private Shared Sub Remove(ByVal page As XTabResultPage, ByVal isRow As Boolean)
            Dim captions As List(Of String) = If(isRow, page.RowCaptions, page.ColumnCaptions)
            captions.RemoveAt(captions.Count - 1)
            For k As Integer = 0 To page.Values.Count - 1
                Dim v As Double(,) = page.Values(k)
                Dim cut(page.RowCaptions.Count - 1, page.ColumnCaptions.Count - 1) As Double
                For r As Integer = 0 To page.RowCaptions.Count - 1
                    For c As Integer = 0 To page.ColumnCaptions.Count - 1
                        cut(r, c) = v(r, c)
                    Next
                Next
                page.Values(k) = cut
            Next
        End Sub
    End Class

End Namespace
