Imports SyvonixSurvey
Imports SyvonixCommon

''' <summary>The survey library on the seeded sample survey (a copy of stubs/SurveyData/Sample.qes).</summary>
Public Class SurveyTests

    ''' <summary>
    ''' Set once, the first time the class is used, so every test finds the databases, the copied
    ''' sample file and both app-path settings pointing at the same temporary folder.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Prepare()

    ''' <summary>
    ''' Reading TestDatabase.Folder first makes the module create the databases and settings file.
    ''' LayOutSample can then copy Sample.qes into that folder. Both path keys are set to the same
    ''' folder.
    ''' </summary>
    Private Shared Function Prepare() As String
        Dim dir As String = TestDatabase.Folder
        TestDatabase.LayOutSample()
        AppSettings.GetInstance()(AppSettings.eKey.SYVONIX_APP_PATH) = dir
        AppSettings.GetInstance()(AppSettings.eKey.PhysicalAppPath) = dir
        Return dir
    End Function

    <Fact>
    Public Sub SampleSurveyLoadsFromItsDataFile()
        ' Survey 1 is the seeded sample. Reload has to succeed before its state and questions are
        ' read.
        Dim survey As ISurvey = SurveyFactory.GetSurvey(1)
        Assert.True(survey.Reload())
        Assert.Equal(eSurveyGlobalState.eLoaded, survey.GetSurveyState().State)
        ' The sample data file is expected to give six questions, a second response of Q1
        ' captioned Female, and 18 interviews in the first wave of survey 1.
        Assert.Equal(6, survey.Questions.Count())
        Assert.Equal("Female", survey.Questions.GetFromUniqueIdentifier("Q1").Responses.GetFromUniqueIdentifier("Q1R2").Caption)
        Assert.Equal(18, WaveFactory.GetCollection(1)(0).InterviewCount)
        Assert.Null(SurveyFactory.GetSurvey(0)) ' so that the callers' own not-found branches run
    End Sub

    <Fact>
    Public Sub NewSurveyStopsAtTheLicence()
        ' The count is taken before the attempt so the test can show that a refused save added no
        ' survey.
        Dim count As Integer = SurveyFactory.GetSurveyCount()
        ' Called with no id, the factory gives an unsaved survey, whose Id stays 0 when Save
        ' fails.
        Dim survey As ISurvey = SurveyFactory.GetSurvey()
        survey.Name = "Copy"
        Assert.True(survey.AddDataSource(Folder & "Sample.qes", eDataSourceType.eQes))
        ' Save is expected to return False and record the licence message in LastException rather
        ' than throw.
        Assert.False(survey.Save())
        Assert.Equal("Cannot addsurvey licence reached", survey.LastException.Message)
        Assert.Equal(0, survey.Id)
        Assert.Equal(count, SurveyFactory.GetSurveyCount())
    End Sub

    <Fact>
    Public Sub ListedSurveyGoesToTheBin()
        ' The survey row is written by SQL rather than through Save, which the previous test shows
        ' is refused for a new survey.
        Assert.True(SyvonixDAL.QueryFactory.GetQuery().Execute("INSERT INTO AV_Surveys(SurveyId,Name,ServerId,DataSource,DataSourceType) VALUES(50,'Copy',1,'Sample.qes',0)"))
        Assert.Contains(SurveyFactory.GetCollection(), Function(s) s.Id = 50)
        ' Delete on the listed survey must also take it out of the collection that the factory
        ' lists.
        Assert.True(SurveyFactory.GetSurvey(50).Delete())
        Assert.DoesNotContain(SurveyFactory.GetCollection(), Function(s) s.Id = 50)
    End Sub

    <Fact>
    Public Sub SurveyPropertiesStaySaved()
        Dim survey As ISurvey = SurveyFactory.GetSurvey(1)
        survey.Description = "Changed"
        survey.CaptionInTree = eCaptionType.eLongCaption
        survey.UseInvertData = True
        ' The survey is fetched again through the factory, so the asserts read what Save stored,
        ' not the changed object.
        Assert.True(survey.Save())
        survey = SurveyFactory.GetSurvey(1)
        Assert.Equal("Changed", survey.Description)
        Assert.Equal(eCaptionType.eLongCaption, survey.CaptionInTree)
        Assert.True(survey.UseInvertData)
    End Sub

    <Fact>
    Public Sub CategoriesFollowTheDataFile()
        Dim survey As ISurvey = SurveyFactory.GetSurvey(1)
        ' The same path is added twice and both adds must succeed. The list read next therefore
        ' holds the file source at index 0 and the two added ones at 1 and 2.
        Assert.True(survey.AddDataSource("Sample.qes", eDataSourceType.Path))
        Assert.True(survey.AddDataSource("Sample.qes", eDataSourceType.Path))
        Dim sources As IBasicList(Of ISurveyDataSource) = SurveyFactory.GetSurveyDataSources(1)
        Assert.Equal("Sample.qes", sources(0).Path)
        ' The new order is a ";"-joined list of ids. Putting sources(2) first makes it the second
        ' entry when the list is read again.
        Assert.True(survey.SetDataSourcesOrder(sources(2).Id & ";" & sources(1).Id))
        Assert.Equal(sources(2).Id, SurveyFactory.GetSurveyDataSources(1)(1).Id)
        Assert.True(survey.RemoveDataSource(sources(1).Id))
        Assert.True(survey.RemoveDataSource(sources(2).Id))
        ' Removing an id that is already gone returns False instead of succeeding silently.
        Assert.False(survey.RemoveDataSource(sources(2).Id))
        ' A path with no file behind it is refused.
        Assert.False(survey.AddDataSource("None.qes", eDataSourceType.Path))
    End Sub

    <Fact>
    Public Sub PackageKeepsItsRemovedQuestions()
        ' Id 0 gives a new package. Save gives it the Id that the reread and Delete below use.
        Dim package As ISurveyPackage = SurveyPackageFactory.GetPackage(0)
        package.SurveyId = 1
        package.Name = "Short"
        package.RemoveItems.AddRange({"4", "5"})
        Assert.True(package.Save())
        ' RemoveItems must come back from the database in the order it was added.
        Assert.Equal({"4", "5"}, SurveyPackageFactory.GetPackage(package.Id).RemoveItems)
        Assert.True(package.Delete())
        Assert.DoesNotContain(SurveyPackageFactory.GetCollection(1), Function(p) p.Id = package.Id)
    End Sub

    <Fact>
    Public Sub WeightingsImportFromTheSurveyFile()
        ' The weightings are read from the sample data file, not from the database. Index 1 is the
        ' one whose file id is 2, as the Contains check below shows.
        Dim fromFile As IWeighting = WeightingFactory.GetCollectionFromSurveyFile(1)(1)
        Assert.Equal("Weight by region", fromFile.Name)
        ' Saving imports the file weighting into the database with a new Id, while
        ' IdFromSurveyFile keeps its id in the file.
        Assert.True(fromFile.Save())
        Dim listed As IWeightingCollection = WeightingFactory.GetCollection(1)
        ' The database collection starts with an entry of Id -1 ahead of the saved weightings.
        Assert.Equal(-1, listed(0).Id)
        Assert.Contains(listed, Function(w) w.Id = fromFile.Id AndAlso w.IdFromSurveyFile = 2)
        Assert.True(WeightingFactory.GetWeighting(fromFile.Id).Delete())
    End Sub

    <Fact>
    Public Sub UserSettingsOverrideTheGroupOnlyWhereSet()
        Dim group As New SyvonixUsers.Group(1), user As New SyvonixUsers.User(1)
        ' Group settings are saved with weighting 5 and language 1036. The user's own settings
        ' leave the weighting unset (-9999) and set language 2057. The effective settings then
        ' take weighting 5 from the group and language 2057 from the user.
        Dim groupSettings As ISurveySettings = SurveySettingsFactory.GetByGroup(1, group)
        groupSettings.WeightingId = 5
        groupSettings.LanguageId = 1036
        Assert.True(groupSettings.Save())
        Dim own As ISurveySettings = SurveySettingsFactory.GetByUser(1, user).UserSettings
        Assert.Equal(-9999, own.WeightingId)
        own.LanguageId = 2057
        Assert.True(own.Save())
        Dim effective As ISurveySettings = SurveySettingsFactory.GetByUser(1, user)
        Assert.Equal(5, effective.WeightingId)
        Assert.Equal(2057, effective.LanguageId)
        ' In the group's XML, each survey is an s element carrying its id and name. The sample is
        ' survey 1, named Sample.
        Assert.Contains("<s id=""1"" n=""Sample""", SurveySettingsFactory.GetCollection(group).ToXml())
    End Sub

    <Fact>
    Public Sub StructureIsGenerated()
        Dim done As Boolean
        Dim generator As New SurveyStructure(1)
        ' done is checked straight after GenerateXml without waiting, so OnDone must be raised
        ' before GenerateXml returns.
        AddHandler generator.OnDone, Sub(g) done = True
        generator.GenerateXml()
        Assert.True(done)
        ' Output goes under SurveyResources in a folder named after the survey: State.xml holds
        ' the progress, Structure.xml the question shortcuts.
        Assert.Contains("done", File.ReadAllText(Folder & "SurveyResources/Sample/State.xml"))
        Assert.Contains("shortcut=""brands""", File.ReadAllText(Folder & "SurveyResources/Sample/Structure.xml"))
    End Sub

    <Fact>
    Public Sub SubPopulationCopiesIntoTheTargetSurvey()
        Dim target As ISurvey = SurveyFactory.GetSurvey(1)
        Dim report As Analysis.UserData.IPortfolioReport = Analysis.UserData.PortfolioFactory.GetPorfolioReport()
        ' The adaptor is built from a source survey and a target survey, both survey 1 here.
        ' CopyTo writes a new sub-population and logs each import in the report.
        Dim copy As ISubPopulation = SubPopulationFactory.GetSubPopulation(1, False).CopyTo(SyvonixScripting.SyvonixScriptAdaptorFactory.GetAdaptor(SurveyFactory.GetSurvey(1), target), report)
        ' The copy must get a new Id and keep the script of sub-population 1.
        Assert.True(copy.Id > 1)
        Assert.Equal("gender=2", SubPopulationFactory.GetSubPopulation(copy.Id, False).Script)
        Assert.Contains("Women: imported", File.ReadAllText(report.FilePath))
    End Sub

    ''' <summary>Sub-populations and settings sets saved by the analyst (group 2, company 2) at each level, seen by him, the manager
    ''' (group 3, company 2), the administrator (company 1) and group 2; a temporary copy keeps no row and leaves the saved one alone.</summary>
    <Fact>
    Public Sub SubPopulationsAndSettingsSetsAreSeenByTheirSaveLevel()
        Dim levels As New Dictionary(Of Integer, Integer)
        For level As Integer = 1 To 4
            Dim saved As ISubPopulation = SubPopulationFactory.GetSubPopulation()
            saved.Name = "Level " & level
            saved.SurveyId = 1
            saved.Script = "gender=1"
            saved.ApplyTo = level
            Assert.True(saved.Save(New SyvonixUsers.User(2)))
            ' levels maps each saved Id to its ApplyTo level. This lets seen turn any collection
            ' into the levels of just these four rows, whatever seeded rows it also holds.
            levels(saved.Id) = level
        Next
        Dim seen = Function(list As ISubPopulationCollection) list.Where(Function(s) levels.ContainsKey(s.Id)).Select(Function(s) levels(s.Id)).ToArray()
        ' The saving analyst sees levels 1 to 4, the manager 3 and 4, the administrator only 4,
        ' and group 2 levels 2 to 4.
        Assert.Equal({1, 2, 3, 4}, seen(SubPopulationFactory.GetCollection(1, New SyvonixUsers.User(2), True)))
        Assert.Equal({3, 4}, seen(SubPopulationFactory.GetCollection(1, New SyvonixUsers.User(3), True)))
        Assert.Equal({4}, seen(SubPopulationFactory.GetCollection(1, New SyvonixUsers.User(1), True)))
        Assert.Equal({2, 3, 4}, seen(SubPopulationFactory.GetCollection(1, New SyvonixUsers.Group(2), True)))
        Dim groupSet As Analysis.XTab.IXTabSettings = Analysis.XTab.XTabSettingsFactory.GetSettings(0)
        groupSet.Name = "Analysts"
        groupSet.ApplyTo = 2
        Assert.True(groupSet.Save())
        ' The owning user is written by SQL, so the group-level set belongs to the analyst. He
        ' sees it and user 3 does not.
        SyvonixDAL.QueryFactory.GetQuery().Execute("UPDATE AV_XTabSettings SET UserId=2 WHERE XTabSettingsId=?", groupSet.Id)
        Assert.Contains(Analysis.XTab.XTabSettingsFactory.GetCollection(New SyvonixUsers.User(2)), Function(s) s.Id = groupSet.Id)
        Assert.DoesNotContain(Analysis.XTab.XTabSettingsFactory.GetCollection(New SyvonixUsers.User(3)), Function(s) s.Id = groupSet.Id)
        Dim first As Integer = levels.Keys.First()
        Dim temporary As ISubPopulation = SubPopulationFactory.GetSubPopulation(first, False)
        temporary.Script = "gender=2"
        ' A temporary save gives the changed copy its own Id, readable with the new script. The
        ' saved original keeps gender=1, and no sub-population row exists for the temporary Id.
        Assert.True(temporary.Save(eSubPopulationSaveMethod.SaveTemporary))
        Assert.Equal("gender=2", SubPopulationFactory.GetSubPopulation(temporary.Id, False).Script)
        Assert.Equal("gender=1", SubPopulationFactory.GetSubPopulation(first, False).Script)
        Using reader As IDataReader = SyvonixDAL.QueryFactory.GetQuery().GetReader("SELECT * FROM AV_Survey_SubPopulations WHERE SubPopulationId=?", temporary.Id)
            Assert.False(reader.Read())
        End Using
    End Sub

    ''' <summary>The SUBPOPULATION records of Sample.qes, imported for the analyst as ImportSubPopulationIFrame does.</summary>
    <Fact>
    Public Sub SubPopulationsOfTheDataFileAreImported()
        ' The two SUBPOPULATION records of Sample.qes come back in file order.
        Assert.Equal({"Over 40", "Knows Alpha"}, SubPopulationFactory.GetCollectionFromSurveyFile(1).Select(Function(s) s.Name))
        ' The second argument is the record's id in the file, here that of "Knows Alpha".
        Dim alpha As ISubPopulation = SubPopulationFactory.GetSubPopulationFromSurveyFile(1, 2)
        alpha.ApplyTo = 1
        Assert.True(alpha.Save(New SyvonixUsers.User(2)))
        Dim saved As ISubPopulation = SubPopulationFactory.GetSubPopulation(alpha.Id, False)
        Assert.Equal("brands=1", saved.Script)
        Dim compiler As SyvonixScripting.IScriptCompiler = SyvonixScripting.ScriptCompilerFactory.GetDefaultSyvonixScriptCompiler(1)
        Assert.True(compiler.Compile(saved.Script))
        ' The imported script must compile against survey 1, and 26 is the result expected on the
        ' sample data.
        Assert.Equal(26, compiler.Result)
    End Sub

    ''' <summary>The marks that the tree's chkDK/chkNA act on, and the question of a hierarchy level (hLvl) in a second survey.</summary>
    <Fact>
    Public Sub DontKnowAnswersAndLevelQuestionsComeFromTheDataFile()
        Dim satisfaction As IQuestion = SurveyFactory.GetSurvey(1).Questions.GetFromUniqueIdentifier("Q6")
        ' Q6 is expected to hold three normal responses followed by one marked don't-know and one
        ' marked not-answered.
        Assert.Equal({eResponseBaseType.Normal, eResponseBaseType.Normal, eResponseBaseType.Normal, eResponseBaseType.DK, eResponseBaseType.NA}, satisfaction.Responses.Select(Function(r) r.BaseType).ToArray())
        ' A minimal second data file has one single-choice question, store, with two responses,
        ' and level 1 tied to that shortcut.
        File.WriteAllLines(Folder & "Shop.qes", {"SURVEY|Shop", "HIERARCHY", "QUESTION|1|store|Store|single", "RESPONSE|1|1|Paris", "RESPONSE|1|2|Lyon", "LEVEL|1|Store|store", "INTERVIEW|1|2"})
        Assert.True(SyvonixDAL.QueryFactory.GetQuery().Execute("INSERT INTO AV_Surveys(SurveyId,Name,ServerId,DataSource,DataSourceType) VALUES(51,'Shop',1,'Shop.qes',0)"))
        ' The level and question factories are called without a survey id, so the current survey
        ' is switched to 51. Finally reopens survey 1 even when an assert fails, so the following
        ' tests act on the sample again.
        AppContext.OpenSurvey(51)
        Try
            Dim level As IHierarchicalLevel = HierarchicalLevelFactory.GetLevel("1")
            Assert.Equal("store", level.QuestionShortcut)
            ' Responses is zero-based, so index 1 is the second response, Lyon.
            Assert.Equal("Lyon", QuestionFactory.GetQuestionByShortcut(level.QuestionShortcut).Responses(1).Caption)
        Finally
            AppContext.OpenSurvey(1)
        End Try
    End Sub

    <Fact>
    Public Sub ItemPropertiesKeyRoundTrips()
        ' Parsing the four ";"-separated numbers and writing them back must give the same key,
        ' negative values included.
        Assert.Equal("1;-10;3;-1", ItemPropertiesFactory.FromKey("1;-10;3;-1").ToKey())
    End Sub

    <Fact>
    Public Sub ResponseChangesStayInTheQuestionCollection()
        Dim questions As IQuestionCollection = SurveyFactory.GetSurvey(1).Questions
        Dim question As IQuestion = questions.GetFromUniqueIdentifier("Q2")
        Dim response As IResponse = question.Responses.GetFromUniqueIdentifier("Q2R3")
        response.Caption = "Est"
        response.Properties = ItemPropertiesFactory.FromKey("1;-10;1;-10")
        ' The response is put back into its question, then the question into the survey's
        ' collection. Only after both updates does the reread through questions see the new
        ' caption and WeightingId 1.
        question.Responses.Update(response)
        questions.Update(question)
        response = questions.GetFromUniqueIdentifier("Q2").Responses.GetFromUniqueIdentifier("Q2R3")
        Assert.Equal("Est", response.Caption)
        Assert.Equal(1, response.Properties.WeightingId)
    End Sub

    <Fact>
    Public Sub DataIsReassignedToAnotherUser()
        ' A second user in group 1 gives the data a target owner.
        Assert.True(QueryFactory.GetQuery().Execute("INSERT INTO AV_Users (UserName,UserLogin,GroupId) VALUES ('Other','other',1)"))
        Dim other As Integer = SyvonixUsers.User.FindByLogin("other")
        ' Sub-population 1 must then belong to the new user. The next call hands everything back
        ' so the seeded data keeps its owner.
        Assert.True(New SyvonixUsers.User(1).ReAssignData(other))
        Assert.Equal(other, CType(SubPopulationFactory.GetSubPopulation(1, False), ScriptedItem).UserId)
        Assert.True(New SyvonixUsers.User(other).ReAssignData(1))
        ' Reassigning to an unknown user id fails.
        Assert.False(New SyvonixUsers.User(1).ReAssignData(999))
    End Sub

    <Fact>
    Public Sub UnknownPackageWeightingOrSubPopulationFailsInsteadOfBeingNothing()
        ' An unknown id gives an empty package with Name "" rather than Nothing. Delete then
        ' fails, naming the id and the table.
        Dim package As ISurveyPackage = SurveyPackageFactory.GetPackage(999)
        Assert.Equal("", package.Name)
        Assert.False(package.Delete())
        Assert.Equal("No item 999 in AV_Packages.", CType(package, IExceptionnable).LastException.Message)
        package.Name = "Ghost"
        ' Saving that empty package fails and creates no row.
        Assert.False(package.Save())
        Assert.DoesNotContain(SurveyPackageFactory.GetCollection(0), Function(p) p.Name = "Ghost")
        Dim weighting As IWeighting = WeightingFactory.GetWeighting(999)
        Assert.Equal("", weighting.Name)
        Assert.False(weighting.Delete())
        Assert.Equal("", SubPopulationFactory.GetSubPopulation(999, False).Name)
        ' Id 0 gives Nothing, unlike an unknown id such as 999.
        Assert.Null(SubPopulationFactory.GetSubPopulation(0, False))
    End Sub

    <Fact>
    Public Sub ListNodeNamesAreEncodedOnce()
        ' Whether the caption is passed raw or already encoded, the attribute must come out
        ' encoded exactly once.
        For Each caption As String In {"Second & r4", BrisaTec.mdUsefull.HtmlEncode("Second & r4")}
            Dim node As String = BrisaTec.mdUsefull.GetXmlNodeListAsString("2", caption, "1", "")
            Assert.Contains("caption=""Second &amp; r4""", node)
        Next
        Dim doc As New Xml.XmlDocument()
        ' Once the node is parsed as XML, the attribute reads back as the raw text in both cases.
        doc.LoadXml(BrisaTec.mdUsefull.GetXmlNodeListAsString("3", BrisaTec.mdUsefull.HtmlEncode("O'Brien <b>"), "1", ""))
        Assert.Equal("O'Brien <b>", doc.DocumentElement.GetAttribute("caption"))
        doc.LoadXml(BrisaTec.mdUsefull.GetXmlNodeListAsString("4", "Tom & Jerry's <b>", "1", ""))
        Assert.Equal("Tom & Jerry's <b>", doc.DocumentElement.GetAttribute("caption"))
    End Sub

End Class
