Imports SyvonixCommon

Namespace SyvonixSurvey

    ''' <summary>Writes a survey's structure (questions and responses) to
    ''' SYVONIX_APP_PATH\SurveyResources\&lt;survey name&gt;\Structure.xml, and State.xml, which the
    ''' progress page polls: &lt;state v="running|done|error"/&gt;.</summary>
    Public Class SurveyStructure

        Public Delegate Sub DoneEvent(ByVal generator As SurveyStructure)
        ''' <summary>
        ''' Raised from Finally, so it fires once for each GenerateXml that reaches the Try, whether
        ''' it succeeds or fails.
        ''' </summary>
        Public Event OnDone As DoneEvent
        Public ReadOnly Property SurveyId As Integer

        Public Sub New(ByVal surveyId As Integer)
            _SurveyId = surveyId
        End Sub

        Public Sub GenerateXml()
            ' The id must exist. If GetSurvey gives Nothing, reading survey.Name throws before the
            ' Try, so neither State.xml nor OnDone is written.
            Dim survey As ISurvey = SurveyFactory.GetSurvey(SurveyId)
            ' The path is joined by plain concatenation, so SYVONIX_APP_PATH must end with a
            ' separator. The survey name becomes a folder name.
            Dim folder As String = AppSettings.GetInstance()(AppSettings.eKey.SYVONIX_APP_PATH) & "SurveyResources\" & survey.Name & "\"
            Try
                IO.Directory.CreateDirectory(folder)
                ' "running" is written before the reload so the progress page sees it while the
                ' data file is being read again.
                WriteState(folder, "running")
                ' A failed reload sends its exception to the Catch, and the state becomes "error".
                If Not survey.Reload() Then Throw survey.LastException
                Dim doc As New Xml.XmlDocument()
                doc.AppendChild(doc.CreateElement("survey"))
                doc.DocumentElement.SetAttribute("id", CStr(survey.Id))
                doc.DocumentElement.SetAttribute("name", survey.Name)
                For Each question As IQuestion In survey.Questions
                    Dim q As Xml.XmlElement = doc.CreateElement("q")
                    q.SetAttribute("id", question.UniqueIdentifier)
                    q.SetAttribute("shortcut", question.Shortcut)
                    q.SetAttribute("caption", question.Caption)
                    ' The question type's enum name, in lower case.
                    q.SetAttribute("type", question.Type.ToString().ToLower())
                    For Each response As IResponse In question.Responses
                        Dim r As Xml.XmlElement = doc.CreateElement("r")
                        r.SetAttribute("id", response.UniqueIdentifier)
                        r.SetAttribute("value", response.Value)
                        r.SetAttribute("caption", response.Caption)
                        q.AppendChild(r)
                    Next
                    doc.DocumentElement.AppendChild(q)
                Next
                ' Structure.xml is overwritten on each run. The state becomes "done" only after
                ' the save succeeds.
                doc.Save(folder & "Structure.xml")
                WriteState(folder, "done")
            Catch ex As Exception
                ' The exception is logged and not rethrown. Callers learn of the failure only from
                ' State.xml, since OnDone carries no result.
                SyvonixLogs.LogEvent.AddEvent(ex)
                ' If CreateDirectory itself failed, WriteState finds no folder and writes nothing.
                WriteState(folder, "error")
            Finally
                RaiseEvent OnDone(Me)
            End Try
        End Sub

        Private Shared Sub WriteState(ByVal folder As String, ByVal state As String)
            ' Example content: <state v="done"/>. The file is rewritten whole on each call.
            If IO.Directory.Exists(folder) Then IO.File.WriteAllText(folder & "State.xml", "<state v=""" & state & """/>")
        End Sub

    End Class

End Namespace
