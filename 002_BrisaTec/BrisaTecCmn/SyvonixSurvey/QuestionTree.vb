Imports SyvonixCommon

Namespace SyvonixSurvey

    ''' <summary>The client-tree XML of question trees: &lt;ROOT&gt;&lt;node id caption type="q|r|g" [sel="1|0"] [f=file of the children]/&gt;&lt;/ROOT&gt;.</summary>
    Partial Public Class SurveyStructure

        Public Shared Function ResponsesToXml(ByVal responses As IResponseCollection) As String
            ' With no folder and no name, nothing is written to disk, and group responses get
            ' neither an f attribute nor a child file; only the top-level responses are returned,
            ' wrapped in ROOT.
            Return WriteResponses(responses, Nothing, Nothing)
        End Function

        ''' <summary>Writes Q.xml (the questions) and Q_n.xml (responses of question n; Q_n_m.xml for a group) into the folder.</summary>
        Public Shared Sub GenerateXml(ByVal questions As IQuestionCollection, ByVal folder As String)
            WriteQuestions(questions, folder, "Q")
        End Sub

        ''' <summary>The same for one page of results: Q~{page}.xml and Q~{page}_n.xml.</summary>
        Public Shared Sub GenerateXml(ByVal questions As IQuestionCollection, ByVal folder As String, ByVal page As Integer, ByVal clean As Boolean)
            ' Only the file prefix differs from the first overload; for page 3 the files are
            ' Q~3.xml, Q~3_0.xml, Q~3_1.xml and so on.
            WriteQuestions(questions, folder, "Q~" & page)
        End Sub

        Private Shared Sub WriteQuestions(ByVal questions As IQuestionCollection, ByVal folder As String, ByVal name As String)
            ' CreateDirectory does nothing when the folder already exists. Paths below are built
            ' by plain concatenation, so folder must end with a path separator.
            IO.Directory.CreateDirectory(folder)
            Dim nodes As New Text.StringBuilder()
            For i As Integer = 0 To questions.Count - 1
                Dim q As IQuestion = questions(i)
                ' Question i points at name_i.xml, for example Q_2.xml for the third question. The
                ' short caption is used unless it is Nothing, and only questions that are not
                ' closed get open="1".
                nodes.Append(Node(q.UniqueIdentifier, If(q.ShortCaption, q.Caption), "q", name & "_" & i & ".xml", If(q.IsClosed, "", " open=""1""")))
                ' Each question's response file is written inside the loop, before the question
                ' list itself, which is saved only after the loop ends.
                WriteResponses(q.Responses, folder, name & "_" & i)
            Next
            Save(folder & name & ".xml", nodes.ToString())
        End Sub

        Private Shared Function WriteResponses(ByVal responses As IResponseCollection, ByVal folder As String, ByVal name As String) As String
            Dim nodes As New Text.StringBuilder()
            For i As Integer = 0 To responses.Count - 1
                Dim r As IResponse = responses(i)
                Dim isGroup As Boolean = r.Type = eResponseType.Group
                ' Every response node carries sel="1" or sel="0". A group gets an f attribute only
                ' when files are being written; for example, group 1 of Q_2 points at Q_2_1.xml.
                nodes.Append(Node(r.UniqueIdentifier, r.Caption, If(isGroup, "g", "r"), If(isGroup And name IsNot Nothing, name & "_" & i & ".xml", ""), " sel=""" & If(r.IsSelected, 1, 0) & """"))
                ' The recursion uses name_i as the new prefix, so nested groups go to deeper files
                ' such as Q_2_1_0.xml.
                If isGroup AndAlso name IsNot Nothing Then WriteResponses(r.Responses, folder, name & "_" & i)
            Next
            If name IsNot Nothing Then Save(folder & name & ".xml", nodes.ToString())
            Return "<ROOT>" & nodes.ToString() & "</ROOT>"
        End Function

        Private Shared Function Node(ByVal id As String, ByVal caption As String, ByVal type As String, ByVal file As String, ByVal extra As String) As String
            ' Only id and caption are HTML-encoded; file and extra are inserted as given. An empty
            ' file leaves out the f attribute entirely.
            Return "<node id=""" & Converter.HTMLEncode(id) & """ caption=""" & Converter.HTMLEncode(caption) & """ type=""" & type & """" & If(file = "", "", " f=""" & file & """") & extra & "/>"
        End Function

        Private Shared Sub Save(ByVal path As String, ByVal nodes As String)
            IO.File.WriteAllText(path, "<ROOT>" & nodes & "</ROOT>")
        End Sub

    End Class

    Public Interface IHierarchicalLevel
        ReadOnly Property QuestionShortcut As String
    End Interface

    Partial Public Class HierarchicalLevelFactory
        Private Class Level
            Implements IHierarchicalLevel
            Public Property QuestionShortcut As String Implements IHierarchicalLevel.QuestionShortcut
        End Class

        ''' <summary>The level of the open survey whose id is the key, Nothing when the survey has none (its question is the level's shortcut).</summary>
        Public Shared Function GetLevel(ByVal key As String) As IHierarchicalLevel
            Dim survey As Survey = TryCast(AppContext.GetSurvey(), Survey)
            ' Level ids are compared as strings, so the key must equal CStr of the id exactly.
            ' With no open survey, or a data file that could not be read, the result is Nothing.
            Dim item As Data.DataItem = If(survey Is Nothing OrElse survey.Data() Is Nothing, Nothing, survey.Data().Levels.FirstOrDefault(Function(l) CStr(l.Id) = key))
            Return If(item Is Nothing, Nothing, New Level With {.QuestionShortcut = item.Shortcut})
        End Function
    End Class

End Namespace
