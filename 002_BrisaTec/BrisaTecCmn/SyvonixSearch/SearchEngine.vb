Imports SyvonixSurvey

Namespace SyvonixSearch

    ''' <summary>
    ''' The interface holds the options read by ISearchEngine.Search.
    ''' </summary>
    Public Interface ISearchOptions
        Property CaseSensitive As Boolean
        Property ExactMatch As Boolean
        Property MaxResultsPerPage As Integer
        ''' <summary>"SelectMatchingResponses" (Boolean): only the matching responses stay selected; also LocationKey, PackageId, QuestionClassId.</summary>
        Property CustomOptions As Hashtable
    End Interface

    Public Class SearchOptions
        Implements ISearchOptions
        Public Property CaseSensitive As Boolean Implements ISearchOptions.CaseSensitive
        Public Property ExactMatch As Boolean Implements ISearchOptions.ExactMatch
        ''' <summary>
        ''' Search treats a value of 0 or less as 1.
        ''' </summary>
        Public Property MaxResultsPerPage As Integer = 50 Implements ISearchOptions.MaxResultsPerPage
        ''' <summary>
        ''' Search reads SelectMatchingResponses, QuestionClassId, LocationKey and PackageId from
        ''' this table.
        ''' </summary>
        Public Property CustomOptions As New Hashtable() Implements ISearchOptions.CustomOptions
    End Class

    Public Interface ISearchResult
        Function GetObject() As Object
    End Interface

    Public Interface ISearchResultPage
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal index As Integer) As ISearchResult
    End Interface

    Public Interface ISearchResults
        Inherits IEnumerable(Of ISearchResultPage)
        ReadOnly Property Count As Integer
    End Interface

    Public Interface ISearchEngine
        Function Search(ByVal pattern As String, ByVal options As ISearchOptions) As ISearchResults
    End Interface

    Public Class SearchEngineFactory
        Public Shared Function GetSurveyStructureSearch(ByVal surveyId As Integer) As ISearchEngine
            Return New SurveyStructureSearch(surveyId)
        End Function
    End Class

    ''' <summary>Finds the questions of a survey whose shortcut, caption or a response caption holds the pattern (or is it, for an
    ''' exact match), of the class QuestionClassId (-1 or 0: any), on the level LocationKey (0: any) and kept by the package
    ''' PackageId (0: none); one page of at most MaxResultsPerPage questions, one result a page: the page's question collection.</summary>
    Friend Class SurveyStructureSearch
        Implements ISearchEngine

        ''' <summary>
        ''' Result is both a page and that page's only result; Item ignores the index and returns
        ''' the page itself.
        ''' </summary>
        Private Class Result
            Implements ISearchResult, ISearchResultPage
            ''' <summary>
            ''' The questions that fall on this page, filled by Search.
            ''' </summary>
            Public Questions As IQuestionCollection = QuestionFactory.GetCollection()
            Public Function GetObject() As Object Implements ISearchResult.GetObject
                Return Questions
            End Function
            Public ReadOnly Property Count As Integer Implements ISearchResultPage.Count
                Get
                    Return 1
                End Get
            End Property
            Default Public ReadOnly Property Item(ByVal index As Integer) As ISearchResult Implements ISearchResultPage.Item
                Get
                    Return Me
                End Get
            End Property
        End Class

        Private Class Results
            Inherits List(Of ISearchResultPage)
            Implements ISearchResults
            ''' <summary>
            ''' Private, so that ISearchResults.Count maps onto the list's own Count without
            ''' clashing with it.
            ''' </summary>
            Private ReadOnly Property CountOf As Integer Implements ISearchResults.Count
                Get
                    Return Count
                End Get
            End Property
        End Class

        Private ReadOnly _surveyId As Integer

        Public Sub New(ByVal surveyId As Integer)
            _surveyId = surveyId
        End Sub

        Public Function Search(ByVal pattern As String, ByVal options As ISearchOptions) As ISearchResults Implements ISearchEngine.Search
            Dim found As New Results()
            Dim survey As ISurvey = SurveyFactory.GetSurvey(_surveyId)
            ' An unknown survey gives results with no pages.
            If survey Is Nothing Then Return found
            ' Both comparisons are ordinal, so matching does not depend on culture.
            Dim comparison As StringComparison = If(options.CaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            ' An exact match compares the whole text; otherwise the pattern only has to occur in
            ' it, with Nothing read as "". For example, "age" found in "Average" ignoring case is
            ' a match, but not an exact one.
            Dim matches As Func(Of String, Boolean) = Function(text) If(options.ExactMatch, String.Equals(text, pattern, comparison), (text & "").IndexOf(pattern, comparison) >= 0)
            Dim selectMatching As Boolean = SyvonixCommon.Converter.ToBoolean(options.CustomOptions("SelectMatchingResponses"))
            ' The compiled data file supplies each question's class and level.
            Dim data As Data.SurveyDataFile = SyvonixScripting.ScriptCompilerFactory.SurveyData(_surveyId)
            Dim classId As Integer = SyvonixCommon.Converter.ToInt(options.CustomOptions("QuestionClassId"))
            Dim levelId As Integer = SyvonixCommon.Converter.ToInt(options.CustomOptions("LocationKey"))
            Dim packageId As Integer = SyvonixCommon.Converter.ToInt(options.CustomOptions("PackageId"))
            Dim package As ISurveyPackage = If(packageId > 0, SurveyPackageFactory.GetPackage(packageId), Nothing)
            For Each q As IQuestion In survey.Questions
                ' Questions that are missing from the data file are skipped, whatever the filters
                ' say.
                Dim item As Data.DataItem = data.Questions.FirstOrDefault(Function(d) d.Id = q.Id)
                ' Only positive class and level ids filter, so -1 or 0 lets any through.
                If item Is Nothing OrElse (classId > 0 AndAlso item.ClassId <> classId) OrElse (levelId > 0 AndAlso item.LevelId <> levelId) Then Continue For
                ' A package hides the questions whose Key is in its RemoveItems.
                If package IsNot Nothing AndAlso package.RemoveItems.Contains(q.Key) Then Continue For
                Dim responses As IResponse() = q.Responses.Where(Function(r) matches(r.Caption)).ToArray()
                If Not matches(q.Shortcut) AndAlso Not matches(q.Caption) AndAlso responses.Length = 0 Then Continue For
                ' This changes selection on the survey's own response objects. Non-matching
                ' responses are deselected, and nothing changes when no response matches.
                If selectMatching AndAlso responses.Length > 0 Then
                    For Each r As IResponse In q.Responses
                        r.IsSelected = responses.Contains(r)
                    Next
                End If
                ' A new page is opened when none exists or the last one is full. For example,
                ' MaxResultsPerPage 2 with 5 matches gives pages of 2, 2 and 1.
                If found.Count = 0 OrElse DirectCast(found.Last(), Result).Questions.Count >= Math.Max(1, options.MaxResultsPerPage) Then found.Add(New Result())
                DirectCast(found.Last(), Result).Questions.Add(q)
            Next
            Return found
        End Function
    End Class

End Namespace
