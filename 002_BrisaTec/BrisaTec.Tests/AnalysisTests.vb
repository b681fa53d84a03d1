Imports SyvonixSurvey
Imports SyvonixCommon
Imports Analysis.UserData

''' <summary>Question trees, profiles, the recycle bin, search and folder items on the sample survey (opened as survey 1).</summary>
Public Class AnalysisTests

    ''' <summary>
    ''' The shared constructor lays out the sample survey and opens it as survey 1 once, before any
    ''' test of the class runs. All tests read that same survey.
    ''' </summary>
    Shared Sub New()
        TestDatabase.LayOutSample()
        AppContext.OpenSurvey(1)
    End Sub

    ''' <summary>
    ''' Key and, when given, the unique identifier are set before Refresh, which loads the question
    ''' from the open survey. For example, Q3 with Q3~2 gives Brands known.
    ''' </summary>
    Private Shared Function Question(ByVal key As String, Optional ByVal uid As String = Nothing) As IQuestion
        Dim q As IQuestion = QuestionFactory.GetQuestion()
        q.Key = key
        If uid IsNot Nothing Then q.SetUniqueIdentifier(uid)
        q.Refresh()
        Return q
    End Function

    ''' <summary>
    ''' Each response's ParentResponse is read before Add and written back after it. This keeps the
    ''' parent the response had in q, which the tree moves below depend on.
    ''' </summary>
    Private Shared Function Responses(ByVal q As IQuestion, ByVal ParamArray ids() As String) As IResponseCollection
        Dim list As IResponseCollection = QuestionFactory.GetResponseCollection()
        For Each id As String In ids
            Dim r As IResponse = q.Responses.GetFromUniqueIdentifier(id)
            Dim parent As IResponse = r.ParentResponse
            list.Add(r)
            r.ParentResponse = parent
        Next
        Return list
    End Function

    <Fact>
    Public Sub TreeGroupsSplitsMovesAndRemovesResponses()
        Dim q As IQuestion = Question("Q3", "Q3~2")
        Assert.Equal("Brands known", q.ShortCaption)
        Assert.True(q.IsClosed)
        Dim selected As IResponseCollection = Responses(q, "Q3R1", "Q3R2")
        Dim group As IResponse = QuestionFactory.GetResponse()
        ' Group G1 takes Q3R1 and Q3R2 and is inserted before the first of them. Removing the two
        ' from the top level leaves G1 and Q3R3.
        group.EntryCode = "G1"
        group.Type = eResponseType.Group
        For Each r As IResponse In selected
            group.Responses.Add(r)
        Next
        q.Responses.Insert(selected(0), group)
        q.Responses.Remove(selected)
        Assert.Equal({"G1", "Q3R3"}, q.Responses.Select(Function(r) r.UniqueIdentifier))
        ' Q3R2 can still be found from the question by its identifier, now with G1 as its parent.
        Assert.Same(group, q.Responses.GetFromUniqueIdentifier("Q3R2").ParentResponse)
        Dim beta As IResponseCollection = Responses(q, "Q3R2")
        ' Inserting Q3R2 before the group's first child reorders G1's children to Q3R2 then Q3R1.
        group.Responses.Insert(group.Responses(0), beta)
        Assert.Equal({"Q3R2", "Q3R1"}, group.Responses.Select(Function(r) r.UniqueIdentifier))
        ' To ungroup, the children are copied into their own collection and inserted at the top
        ' level before G1. Removing G1 then leaves Q3R2, Q3R1, Q3R3.
        Dim children As IResponseCollection = QuestionFactory.GetResponseCollection()
        For Each r As IResponse In group.Responses
            children.Add(r)
        Next
        q.Responses.Insert(group, children)
        q.Responses.Remove(group)
        Assert.Equal({"Q3R2", "Q3R1", "Q3R3"}, q.Responses.Select(Function(r) r.UniqueIdentifier))
        q.Responses.Remove(Responses(q, "Q3R1"))
        Assert.Equal(2, q.Responses.Count)
    End Sub

    <Fact>
    Public Sub TreeQuestionsMoveAndCopiesStandApart()
        Dim tree As IQuestionCollection = QuestionFactory.GetCollection()
        tree.Add(Question("Q1"))
        tree.Add(Question("Q2"))
        tree.Add(Question("Q3"))
        Dim moved As IQuestionCollection = QuestionFactory.GetCollection()
        ' tree(2) is Q3. Inserting it before tree(0) moves it to the front, giving Q3, Q1, Q2.
        moved.Add(tree(2))
        tree.Insert(tree(0), moved)
        Assert.Equal({"Q3", "Q1", "Q2"}, tree.Select(Function(q) q.UniqueIdentifier))
        ' Clone gives an independent copy: changing the copy's caption and its first response's
        ' selection leaves tree(1), Gender, untouched.
        Dim copy As IQuestion = tree(1).Clone()
        copy.ShortCaption = "Sex"
        copy.Responses(0).IsSelected = False
        Assert.Equal("Gender", tree(1).ShortCaption)
        Assert.True(tree(1).Responses(0).IsSelected)
        ' Removing Q1 affects this collection only. The survey still returns the gender question
        ' with Male as its first response.
        tree.Remove(tree(1))
        Assert.Null(tree.GetFromUniqueIdentifier("Q1"))
        Assert.Equal("Male", QuestionFactory.GetQuestionByShortcut("gender").Responses(0).Caption)
    End Sub

    <Fact>
    Public Sub ProfileNeedsANameThenGoesToTheBinAndBack()
        Dim rows As IQuestionCollection = QuestionFactory.GetCollection()
        rows.Add(Question("Q1"))
        Dim profile As IProfileQuestions = ProfileQuestionsFactory.GetProfile()
        profile.SurveyId = 1
        ' A profile with no name is refused with a message, and the same rows save once it is
        ' named.
        Assert.False(profile.Save(rows))
        Assert.Equal("The name of the profile is empty", profile.LastException.Message)
        profile.Name = "Rows"
        Assert.True(profile.Save(rows))
        Dim user As New SyvonixUsers.User(profile.CreatedBy)
        Assert.Contains(ProfileQuestionsFactory.GetCollection(1, user), Function(p) p.Id = profile.Id)
        Assert.Equal("Gender", ProfileQuestionsFactory.GetProfile(profile.Id).GetQuestions()(0).ShortCaption)
        ' Delete takes the profile out of the user's list for survey 1 and puts it in the
        ' RecycleBin. The bin entry is found by Id and type name, and Restore, given the table
        ' name mapped from that type, brings the profile back.
        Assert.True(profile.Delete())
        Assert.DoesNotContain(ProfileQuestionsFactory.GetCollection(1, user), Function(p) p.Id = profile.Id)
        Dim bin As New RecycleBin()
        Dim item As IDbObject = Enumerable.Range(0, bin.Count).Select(Function(i) bin(i)).First(Function(o) o.Id = profile.Id AndAlso o.GetType().Name = "ProfileQuestions")
        Assert.True(bin.Restore(DbMap.FieldsSearch.GetTableName(item.GetType().Name), item.Id))
        Assert.Contains(ProfileQuestionsFactory.GetCollection(1, user), Function(p) p.Id = profile.Id)
    End Sub

    <Fact>
    Public Sub MyViewIsKeptPerUserAndSurvey()
        Dim view As IQuestionCollection = QuestionFactory.GetCollection()
        view.Add(Question("Q4"))
        ' SaveMyView keeps the view for the current user and survey, and GetMyView reads back Q4
        ' as its first question.
        Assert.True(ProfileQuestionsFactory.SaveMyView(view))
        Assert.Equal("Q4", ProfileQuestionsFactory.GetMyView().GetQuestions()(0).Key)
    End Sub

    <Fact>
    Public Sub SearchPagesTheMatchingQuestions()
        ' With two results per page, the term e gives a Count of 3. SelectMatchingResponses marks
        ' the responses that match the term.
        Dim options As New SyvonixSearch.SearchOptions() With {.MaxResultsPerPage = 2}
        options.CustomOptions("SelectMatchingResponses") = True
        Dim engine As SyvonixSearch.ISearchEngine = SyvonixSearch.SearchEngineFactory.GetSurveyStructureSearch(1)
        Assert.Equal(3, engine.Search("e", options).Count)
        ' amm gives a single result whose object is a question collection. Of brands' three
        ' responses, only the third is selected.
        Dim brands As IQuestionCollection = DirectCast(engine.Search("amm", options).Single()(0).GetObject(), IQuestionCollection)
        Assert.Equal({False, False, True}, brands(0).Responses.Select(Function(r) r.IsSelected))
        ' With ExactMatch, the fragment amm finds nothing while the whole word Gamma finds one
        ' result.
        options.ExactMatch = True
        Assert.Equal(0, engine.Search("amm", options).Count)
        Assert.Equal(1, engine.Search("Gamma", options).Count)
    End Sub

    ''' <summary>The classes that SelSearchs offers, and the search kept to a class, a package and a level as SelSearchsIFrame passes them.</summary>
    <Fact>
    Public Sub SearchKeepsToTheQuestionClassPackageAndLevel()
        Dim count As Object = Nothing, ids As Object = Nothing, labels As Object = Nothing
        ' GetQuestionClassList fills its three ByRef Object arguments with the class count, their
        ' ids and their labels.
        AppContext.GetBrisaTecCtrl(1).GetQuestionClassList(count, ids, labels)
        Assert.Equal(2, count)
        Assert.Equal({"Profile", "Opinion"}, labels)
        Dim options As New SyvonixSearch.SearchOptions()
        ' QuestionClassId 2 limits the search to that class. found returns the shortcuts of the
        ' questions that e matches within it.
        options.CustomOptions("QuestionClassId") = 2
        Dim engine As SyvonixSearch.ISearchEngine = SyvonixSearch.SearchEngineFactory.GetSurveyStructureSearch(1)
        Dim found = Function() DirectCast(engine.Search("e", options).Single()(0).GetObject(), IQuestionCollection).Select(Function(q) q.Shortcut)
        Assert.Equal({"brands", "comment", "satisfaction"}, found())
        ' A new package for survey 1 removes item 5. Once PackageId is set, comment drops out of
        ' the results.
        Dim package As ISurveyPackage = SurveyPackageFactory.GetPackage(0)
        package.SurveyId = 1
        package.RemoveItems.Add("5")
        Assert.True(package.Save())
        options.CustomOptions("PackageId") = package.Id
        Assert.Equal({"brands", "satisfaction"}, found())
        ' LocationKey 2 narrows the search to a level where e matches nothing.
        options.CustomOptions("LocationKey") = 2
        Assert.Equal(0, engine.Search("e", options).Count)
    End Sub

    <Fact>
    Public Sub TreeFilesHoldTheGroups()
        Dim q As IQuestion = Question("Q2")
        Dim group As IResponse = QuestionFactory.GetResponse()
        group.EntryCode = "G"
        group.Type = eResponseType.Group
        ' Q2's first response moves into group G, which takes its place at the top of Q2.
        group.Responses.Add(q.Responses(0))
        q.Responses.Insert(q.Responses(0), group)
        q.Responses.Remove(Responses(q, "Q2R1"))
        Dim tree As IQuestionCollection = QuestionFactory.GetCollection()
        tree.Add(q)
        Dim folder As String = TestDatabase.Folder & "tree\"
        ' GenerateXml writes one file per level. Q_0.xml refers to the group's file Q_0_0.xml
        ' through its f attribute, and that file holds the grouped response captioned North.
        SurveyStructure.GenerateXml(tree, folder)
        Assert.Contains("f=""Q_0_0.xml""", File.ReadAllText(folder & "Q_0.xml"))
        Assert.Contains("caption=""North""", File.ReadAllText(folder & "Q_0_0.xml"))
    End Sub

    <Fact>
    Public Sub FolderItemsKeepTheirOrderAndGoToTheBin()
        Dim q As Query = QueryFactory.GetQuery()
        Dim folder As Integer
        ' This Execute overload takes the table and key column and returns the new FolderId in
        ' folder.
        Assert.True(q.Execute("INSERT INTO AV_Folders (Name,SurveyId,UserId) VALUES ('Folder',1,1)", folder, "AV_Folders", "FolderId"))
        ' Two items, A with order 0 and B with order 1, are inserted in one statement.
        Assert.True(q.Execute("INSERT INTO AV_Portfolio_Items (PortfolioId,Name,ItemOrder) VALUES (?,'A',0),(?,'B',1)", folder, folder))
        Dim items As IPortfolioItem() = PortfolioFactory.GetPortfolio(folder).Items.ToArray()
        ' After the orders are swapped and A is renamed and saved, the folder reloads as B then
        ' A2.
        items(1).ChangeOrder(0)
        items(0).ChangeOrder(1)
        items(0).Name = "A2"
        Assert.True(items(0).Save())
        Assert.Equal({"B", "A2"}, PortfolioFactory.GetPortfolio(folder).Items.Select(Function(i) i.Name))
        ' Deleting B leaves one item in the folder and puts B in the RecycleBin as a
        ' PortfolioItem.
        Assert.True(items(1).Delete())
        Assert.Equal(1, PortfolioFactory.GetPortfolio(folder).Items.Count)
        Dim bin As New RecycleBin()
        Assert.Contains(Enumerable.Range(0, bin.Count).Select(Function(i) bin(i)), Function(o) o.Id = items(1).Id AndAlso o.GetType().Name = "PortfolioItem")
    End Sub

End Class
