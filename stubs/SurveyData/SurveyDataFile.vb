' Stands in for the maker's survey data engine (.qes/.qew/.qem/.pkd/.sav files cannot be read here):
' reads a plain text layout of its own, whatever the extension. One record a line, fields split by "|", [..] optional:
'   SURVEY|title            LANGUAGE|lcid|name        QUESTION|id|shortcut|caption|single|multiple|numeric|open[|class id[|level id, 1]]
'   RESPONSE|questionId|value|caption[|DK (don't know) or NA (no answer)]      WEIGHTING|id|name
'   LEVEL|id|caption[|shortcut of the level's question]      WAVE|id|name      SCENARIO|id|name       HIERARCHY
'   CLASS|id|name (a question class)      SUBPOPULATION|id|name|script (offered for import)
'   INTERVIEW|waveId|value of each question in order (multiple: values split by ";", empty: no answer)
' Lines starting with "#" and empty lines are skipped.
Namespace SyvonixSurvey.Data

    Public Class DataItem
        Public Id As Integer
        Public Name As String
        Public Shortcut As String
        Public Type As String
        Public ClassId, LevelId As Integer
        Public Script As String
        Public Responses As New List(Of DataItem)
    End Class

    Public Class SurveyDataFile
        Public Title As String = ""
        Public IsHierarchy As Boolean
        Public Languages As New List(Of DataItem)
        Public Questions As New List(Of DataItem)
        Public Weightings As New List(Of DataItem)
        Public Levels As New List(Of DataItem)
        Public Waves As New List(Of DataItem)
        Public Scenarios As New List(Of DataItem)
        Public Classes As New List(Of DataItem)
        Public SubPopulations As New List(Of DataItem)
        Public Interviews As New List(Of String())

        Public Shared Function Load(ByVal path As String) As SurveyDataFile
            Dim data As New SurveyDataFile()
            For Each line As String In IO.File.ReadAllLines(path, Text.Encoding.UTF8)
                If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
                Dim f As String() = line.Split("|"c)
                Dim at As Func(Of Integer, String) = Function(n) If(f.Length > n, f(n), "")
                Dim item As New DataItem With {.Id = Val(at(1)), .Name = at(2)}
                Select Case f(0).ToUpperInvariant()
                    Case "SURVEY" : data.Title = f(1)
                    Case "HIERARCHY" : data.IsHierarchy = True
                    Case "LANGUAGE" : data.Languages.Add(item)
                    Case "QUESTION"
                        item.Shortcut = f(2) : item.Name = f(3) : item.Type = f(4).ToLowerInvariant()
                        item.ClassId = Val(at(5)) : item.LevelId = If(at(6) = "", 1, Val(at(6)))
                        data.Questions.Add(item)
                    Case "RESPONSE" : data.Questions.First(Function(q) q.Id = item.Id).Responses.Add(New DataItem With {.Id = CInt(f(2)), .Name = f(3), .Type = at(4).ToUpperInvariant()})
                    Case "WEIGHTING" : data.Weightings.Add(item)
                    Case "LEVEL"
                        item.Shortcut = at(3)
                        data.Levels.Add(item)
                    Case "CLASS" : data.Classes.Add(item)
                    Case "SUBPOPULATION"
                        item.Script = String.Join("|", f.Skip(3))
                        data.SubPopulations.Add(item)
                    Case "WAVE" : data.Waves.Add(item)
                    Case "SCENARIO" : data.Scenarios.Add(item)
                    Case "INTERVIEW" : data.Interviews.Add(f.Skip(1).ToArray())
                    Case Else : Throw New FormatException("Unknown record: " & f(0))
                End Select
            Next
            Return data
        End Function

        ''' <summary>The number of interviews of a wave.</summary>
        Public Function CountOfWave(ByVal waveId As Integer) As Integer
            Return Interviews.Where(Function(i) Val(i(0)) = waveId).Count()
        End Function
    End Class

End Namespace
