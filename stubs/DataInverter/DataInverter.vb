' Stands in for DataInverter.exe, the outside program that inverts a survey's data for the "invert and reload" task:
'   DataInverter "<data file>" /invert /type:N [/surveyId:N /surveyConnection:"..."]
' reads the data file through the plain layout's reader (stubs/SurveyData) and writes beside it "<data file>.inv", the
' interviews' answers by question: one line a question, its id then the answer of each interview, split by "|".
' Exit code 0 when written; 1, with the reason on the error output, when the file cannot be read or written.
Module DataInverter

    Function Main(ByVal args As String()) As Integer
        Try
            Dim data As SyvonixSurvey.Data.SurveyDataFile = SyvonixSurvey.Data.SurveyDataFile.Load(args(0))
            IO.File.WriteAllLines(args(0) & ".inv", data.Questions.Select(Function(q, i) q.Id & "|" & String.Join("|", data.Interviews.Select(Function(v) If(i + 1 < v.Length, v(i + 1), "")))))
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

End Module
