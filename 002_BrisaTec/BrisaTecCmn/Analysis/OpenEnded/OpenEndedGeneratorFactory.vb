Imports SyvonixCommon
Imports SyvonixScripting
Imports SyvonixSurvey

Namespace Analysis.OpenEnded

    ''' <summary>
    ''' Generate returns False on failure and leaves the exception in LastException; ResponseCount
    ''' is set by Generate.
    ''' </summary>
    Public Interface IOpenEndedGenerator
        Inherits IExceptionnable
        ReadOnly Property ResponseCount As Integer
        Function Generate() As Boolean
    End Interface

    Public Class OpenEndedGeneratorFactory
        Public Shared Function GetHTMLGenerator(ByVal question As IQuestion, ByVal subPopId As Integer, ByVal outputDir As String, ByVal pageSize As Integer, ByVal template As String) As IOpenEndedGenerator
            ' The generator is set up through its Friend fields and nothing is checked here;
            ' pageSize must be above zero for Generate to succeed.
            Return New HtmlGenerator With {._question = question, ._subPopId = subPopId, ._dir = outputDir, ._size = pageSize, ._template = template}
        End Function

        ''' <summary>Lists the answers of the open survey's interviews (of the sub-population, -1 none) to the question: pages o0.htm, o1.htm...
        ''' of the template ([TITLE] the question, [BODY] the answers and the links to the other pages), and all of them in {shortcut}.zip.</summary>
        Private Class HtmlGenerator
            Implements IOpenEndedGenerator
            Friend _question As IQuestion
            Friend _subPopId, _size As Integer
            Friend _dir, _template As String
            Public Property ResponseCount As Integer Implements IOpenEndedGenerator.ResponseCount
            Public Property LastException As Exception Implements IExceptionnable.LastException

            Public Function Generate() As Boolean Implements IOpenEndedGenerator.Generate
                Try
                    Dim data As SyvonixSurvey.Data.SurveyDataFile = ScriptCompilerFactory.SurveyData(AppContext.GetSurvey().Id)
                    ' Answers are read one column after the question's position in the data file.
                    ' A question that is not found gives 0, and the filter below then keeps no
                    ' answers.
                    Dim index As Integer = data.Questions.FindIndex(Function(q) q.Shortcut = _question.Shortcut) + 1
                    Dim interviews As IEnumerable(Of String()) = data.Interviews
                    ' Only a positive sub-population id filters the interviews; 0 and -1 keep them
                    ' all.
                    If _subPopId > 0 Then
                        ' The sub-population's script is compiled once into a function of an
                        ' interview row, and only rows for which it is true are kept.
                        Dim filter As Func(Of String(), Object) = New ScriptEngine(data).Parse(SubPopulationFactory.GetSubPopulation(_subPopId, False).Script)
                        interviews = interviews.Where(Function(i) ScriptEngine.IsTrue(filter(i)))
                    End If
                    ' Blank answers are skipped, and so are rows too short to hold the column.
                    Dim answers As List(Of String) = interviews.Where(Function(i) index > 0 AndAlso index < i.Length AndAlso i(index) <> "").Select(Function(i) i(index)).ToList()
                    ResponseCount = answers.Count
                    Dim zip As New Zipper(_dir & FileIO.CleanFileName(_question.Shortcut) & ".zip")
                    ' At least one page is written even when there are no answers. For example, 25
                    ' answers with a page size of 10 give Ceiling(2.5) = 3 pages.
                    Dim pages As Integer = Math.Max(1, CInt(Math.Ceiling(answers.Count / _size)))
                    For p As Integer = 0 To pages - 1
                        Dim body As New Text.StringBuilder("<table>")
                        ' Page p holds answers p*size to p*size+size-1.
                        For Each answer As String In answers.Skip(p * _size).Take(_size)
                            body.Append("<tr><td>" & Web.HttpUtility.HtmlEncode(answer) & "</td></tr>")
                        Next
                        body.Append("</table>")
                        ' In the navigation, the current page's number is plain text and every
                        ' other number links to o{k}.htm.
                        For k As Integer = 0 To pages - 1
                            body.Append(If(k = p, " " & (k + 1), " <a href=""o" & k & ".htm"">" & (k + 1) & "</a>"))
                        Next
                        ' Page file names do not depend on the question, so pages already in the
                        ' output folder with the same numbers are overwritten.
                        Dim file As String = _dir & "o" & p & ".htm"
                        IO.File.WriteAllText(file, _template.Replace("[TITLE]", Web.HttpUtility.HtmlEncode(_question.ShortCaption)).Replace("[BODY]", body.ToString()))
                        zip.AddFile(file)
                    Next
                    Return zip.Zip()
                Catch ex As Exception
                    LastException = ex
                    Return False
                End Try
            End Function
        End Class
    End Class

End Namespace
