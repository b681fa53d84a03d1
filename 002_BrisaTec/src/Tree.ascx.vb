' Serves asynchronous tree-view requests for a question editor. The "action" request parameter
' picks an operation. Most operations load a question collection from WebCache under the name in
' "tvw" (or the clipboard name for a copy), change questions or responses in it, store it back and
' reply with a short <r id="..."> element. Items arrive as ";"-separated unique identifiers in "q"
' and "r", with escaped semicolons restored by GetDecodedUniqueIdentifier, and "ALL" stands for
' the whole tree or for all of one question's responses. Response-level operations first narrow
' "q" to one refreshed question through GetQuestionOfResponses. WriteSuccess and WriteError call
' Response.End, so the cache has to be written before the reply and no step after an error runs.
Imports System.Web.UI
Imports SyvonixSurvey
Imports SyvonixSurvey.SurveyStructure
Imports SyvonixCommon
Imports SyvonixUsers
Imports Analysis.UserData
Imports System.Xml
Imports System.Text.RegularExpressions

Partial Public Class AsynchTreeView
    Inherits Page

    ''' <summary> The format of the response </summary>
    ''' <remarks></remarks>
    Const RESPONSE_FORMAT As String = "<r id=""{0}"">{1}</r>"

    ''' <summary> The name of the target tree-view </summary>
    ''' <remarks></remarks>
    Private m_strTargetTreeName As String = String.Empty

    ''' <summary>The target Tree</summary>
    Private m_MyTargetTree As IQuestionCollection = Nothing

    ''' <summary> The dictionary </summary>
    ''' <remarks></remarks>
    Private m_MyTranslation As Translation = AppContext.GetTranslation

    ''' <summary>
    ''' Selects which special responses ChangeDKNAs toggles. DKNAs (3) covers both kinds, but the
    ''' code tests it by equality, not as a bit mask.
    ''' </summary>
    Private Enum eDKNA
        DKs = 1
        NAs = 2
        DKNAs = 3
    End Enum

    ''' <summary>
    ''' Dispatches on "action". Actions that read or change a named tree first go through
    ''' InitTargetTreeView, which ends the request with an error if the tree name is empty or the
    ''' tree is not in the cache.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Clears anything already buffered so the client gets only the <r> element or XML written
        ' below.
        Response.Clear()

        ' VB string comparison treats Nothing as equal to String.Empty, so a request with no
        ' "action" parameter also lands in the first case.
        Select Case Request.Params("action")
            Case String.Empty
                ' The action is empty
                WriteError("Undefined action")

            ' Answers with the raw responses XML of one level's question rather than the usual <r>
            ' status element.
            Case "hLvl"
                ' get by hierarchical level
                LoadHierarchicalLevel()

            ' Fills the row, column and edge caches from the user's survey settings.
            Case "loadDefaultQ"

                ' get default questions
                LoadDefaultQuestions()

            ' Any other action name is treated as a tree operation. An unknown name still
            ' initialises the target tree but matches no inner case, so nothing is written.
            Case Else
                ' Initialize the target tree view
                InitTargetTreeView(Request.Params("action"))

                ' Default case, the controls has inherited of CtlTreeView
                ' m_MyTargetTree variable is defined
                If Not IsNothing(m_MyTargetTree) Then
                    ' m_MyTargetTree variable is defined
                    Select Case Request.Params("action")
                        ' Adds questions from a source tree and, when "bef" is given, moves them
                        ' into place.
                        Case "add"                  ' Add
                            Add()

                        ' Moves the selected questions or responses before the item named by
                        ' "bef".
                        Case "ins"                  ' Insert
                            Insert()

                        ' Deletes the selected questions, or the selected responses of one
                        ' question.
                        Case "rmv"                  ' Remove
                            Remove()

                        ' Gives every selected question or response the caption in "n".
                        Case "rn"                  ' Rename
                            Rename()

                        ' Sets response selection states from "chkV".
                        Case "chk"
                            Check()

                        ' Wraps the selected responses in a new group response.
                        Case "grp"              ' Group
                            DoGroup()

                        ' Replaces each selected group response with its children.
                        Case "spl"              ' Split
                            Split()

                        ' Fills the clipboard tree, since InitTargetTreeView maps "cpy" to
                        ' "TvwClipBoard".
                        Case "cpy"
                            ' Copy
                            Copy()

                        ' Adds clipboard questions to the target tree without emptying the
                        ' clipboard.
                        Case "pst"
                            ' Paste
                            Paste()

                        ' Copies the response layout of one closed question onto the selected
                        ' questions.
                        Case "pstPr"
                            ' Paste presentation
                            PastePresentation()

                        ' Toggles only the DK responses of the selected questions.
                        Case "chkDK"
                            ChangeDKNAs(eDKNA.DKs)

                        ' Toggles only the NA responses of the selected questions.
                        Case "chkNA"
                            ChangeDKNAs(eDKNA.NAs)

                        ' Toggles both DK and NA responses of the selected questions.
                        Case "chkDKNA"
                            ChangeDKNAs(eDKNA.DKNAs)
                    End Select
                End If
        End Select
    End Sub

    ''' <summary> Load the 3 panels </summary>
    ''' <remarks></remarks>
    Private Sub LoadDefaultQuestions()

        ' Each panel starts as an empty collection and is replaced only when a profile is
        ' configured and found. A panel with no profile is still cached, but empty.
        Dim TvwRow As IQuestionCollection
        Dim TvwCol As IQuestionCollection
        Dim TvwEdge As IQuestionCollection
        Dim objProfile As IProfileQuestions
        Dim objSurvey As ISurvey
        Dim objLoggedUser As User
        Dim objSurveySettings As ISurveySettings

        ' Survey, user and settings are looked up in this order because the settings lookup needs
        ' both the survey Id and the logged user.
        objSurvey = AppContext.GetSurvey
        If IsNothing(objSurvey) Then
            WriteError("Cannot found the survey in the context")
            Exit Sub
        End If

        objLoggedUser = AppContext.GetUser()
        If IsNothing(objLoggedUser) Then
            WriteError("Cannot found the user in the context")
            Exit Sub
        End If

        ' The settings hold one profile number per panel; zero or less means no default questions
        ' for that panel.
        objSurveySettings = SurveySettingsFactory.GetByUser(objSurvey.Id, objLoggedUser)
        If IsNothing(objSurveySettings) Then
            WriteError("Cannot found the survey settings")
            Exit Sub
        End If

        ' Row
        TvwRow = QuestionFactory.GetCollection

        ' Builds the row panel from the configured profile's questions.
        If objSurveySettings.DefaultQuestionsInRow > 0 Then
            objProfile = ProfileQuestionsFactory.GetProfile(objSurveySettings.DefaultQuestionsInRow)
            If Not IsNothing(objProfile) Then TvwRow = objProfile.GetQuestions
        End If

        ' Stored under "TvwRow"; AddQuestionFromCachedSource treats this name as a panel whose
        ' questions are moved out when used.
        WebCache.SetValue("TvwRow", TvwRow)

        ' Col
        TvwCol = QuestionFactory.GetCollection
        ' Same pattern for the column panel.
        If objSurveySettings.DefaultQuestionsInColumn > 0 Then
            objProfile = ProfileQuestionsFactory.GetProfile(objSurveySettings.DefaultQuestionsInColumn)
            If Not IsNothing(objProfile) Then TvwCol = objProfile.GetQuestions
        End If

        ' Stored under "TvwCol", a moved-from panel like the row cache.
        WebCache.SetValue("TvwCol", TvwCol)

        ' Edge
        TvwEdge = QuestionFactory.GetCollection

        ' Same pattern for the edge panel.
        If objSurveySettings.DefaultQuestionsInEdge > 0 Then
            objProfile = ProfileQuestionsFactory.GetProfile(objSurveySettings.DefaultQuestionsInEdge)
            If Not IsNothing(objProfile) Then TvwEdge = objProfile.GetQuestions
        End If

        ' Stored under "TvwEdge", after which success is reported once for all three panels.
        WebCache.SetValue("TvwEdge", TvwEdge)

        ' Write success
        WriteSuccess()

    End Sub

    ''' <summary> Write the responses of the question of a hierarchical level </summary>
    ''' <remarks></remarks>
    Private Sub LoadHierarchicalLevel()

        ' Reads "hLvlK", finds the level, and from the level's question shortcut finds the
        ' question whose responses are returned.
        Dim MyLevel As IHierarchicalLevel
        Dim MyQuestion As IQuestion

        ' A missing level and a missing question give separate error messages, so the client can
        ' tell which lookup failed.
        MyLevel = HierarchicalLevelFactory.GetLevel(Request.Params("hLvlK"))
        If IsNothing(MyLevel) Then
            WriteError("Cannot initialize the level")
            Exit Sub
        End If

        ' The level refers to its question by shortcut, not by unique identifier, so the lookup
        ' goes through QuestionFactory rather than a cached tree.
        MyQuestion = QuestionFactory.GetQuestionByShortcut(MyLevel.QuestionShortcut)
        If IsNothing(MyQuestion) Then
            WriteError("Cannot found the question")
            Exit Sub
        End If

        ' The XML is written straight out, so a successful reply carries no <r id> status wrapper.
        Response.Write(SurveyStructure.ResponsesToXml(MyQuestion.Responses))
        Response.End()

    End Sub

    ''' <summary>Add a new question to the <see cref="m_MyTargetTree"/>
    ''' Create a question
    ''' Add the question
    ''' Insert it</summary>
    ''' <remarks></remarks>
    Private Sub Add()

        ' Reads the name of the tree that supplies the new questions.
        Dim strTvwSource As String  ' The source of new questions
        strTvwSource = Request.Params("tvwSrc")

        ' The source must be defined
        If strTvwSource = String.Empty Then
            WriteError("The source was not defined")
            Exit Sub
        End If

        ' The main tree is matched by question key, while every other source is matched by unique
        ' identifier and may have different source and target identifiers.
        If strTvwSource = "TvwMain" Then
            AddQuestionFromMainSource()
        Else
            AddQuestionFromCachedSource(strTvwSource)
        End If

        ' Insert returns False only when "bef" is empty; it has then written nothing, so the tree
        ' is stored and success written here. Otherwise Insert has already stored the tree, or
        ' reported an error, and ended the request.
        If Not Insert() Then UpdateTreeView()

    End Sub

    ''' <summary>
    ''' Clones questions out of a cached source tree into the target tree, giving each clone a
    ''' target identifier taken from "q". Source identifiers come from "iQ" when present, otherwise
    ''' "q" is used for both.
    ''' </summary>
    Private Sub AddQuestionFromCachedSource(ByVal Source As String)

        Dim TvwSource As IQuestionCollection
        Dim QuestionsToRemove As IQuestionCollection
        Dim strTargetKey() As String
        Dim strSourceKey() As String
        Dim iElement As Int32
        Dim OriginalQ As IQuestion
        Dim CopyOFOrg As IQuestion

        ' Loads the source tree from the cache.
        TvwSource = WebCache.GetValue(Source)
        If IsNothing(TvwSource) Then
            WriteError("Cannot found the source tree")
            Exit Sub
        End If

        QuestionsToRemove = Nothing
        ' Questions taken from the row, column or edge panels are moved: they are gathered here
        ' and removed from that panel afterwards. Other sources, such as the clipboard, keep their
        ' questions and can be used again.
        If Source = "TvwRow" Or Source = "TvwCol" Or Source = "TvwEdge" Then
            QuestionsToRemove = QuestionFactory.GetCollection
        End If

        ' "q" and "iQ" are parallel lists matched by position. For example, q="a;b" with iQ="x;y"
        ' clones source question x as a and y as b.
        strTargetKey = Request.Params("q").Split(";")
        strSourceKey = strTargetKey
        If Not String.IsNullOrEmpty(Request.Params("iQ")) Then strSourceKey = Request.Params("iQ").Split(";")

        ' A length mismatch would pair identifiers wrongly, so the whole request is refused before
        ' anything is added.
        If strTargetKey.Length <> strSourceKey.Length Then
            WriteError("The number of initial keys and the number of new keys is not the equal")
            Exit Sub
        End If

        ' Source identifiers not found in the source tree are skipped silently, and so are their
        ' paired target identifiers.
        For iElement = 0 To strSourceKey.Length - 1

            ' Get the question from cache
            OriginalQ = TvwSource.GetFromUniqueIdentifier(GetDecodedUniqueIdentifier(strSourceKey(iElement)))

            If Not IsNothing(OriginalQ) Then
                ' The clone, not the cached original, gets the new identifier and the response
                ' selection, so the source tree's question stays unchanged until it is removed
                ' below.
                CopyOFOrg = OriginalQ.Clone()
                ' Sets the target identifier taken from the same position in "q".
                CopyOFOrg.SetUniqueIdentifier(GetDecodedUniqueIdentifier(strTargetKey(iElement)))
                ' Applies any "onlyChk" response selection to the clone.
                ApplyResponsesSettings(CopyOFOrg)
                ' Appends the clone; Add calls Insert afterwards to move it when "bef" is set.
                m_MyTargetTree.Add(CopyOFOrg)

                ' Add this to the list of questions to be removed
                If Not IsNothing(QuestionsToRemove) Then QuestionsToRemove.Add(OriginalQ)

            End If
        Next

        ' Only the panel sources are rewritten to the cache, without the questions that were just
        ' moved.
        If Not IsNothing(QuestionsToRemove) Then
            TvwSource.Remove(QuestionsToRemove)
            WebCache.SetValue(Source, TvwSource)
        End If

    End Sub

    ''' <summary>
    ''' Adds questions from "TvwMain", which is looked up by the question key (the part before the
    ''' first "~") while the clone gets the full decoded entry as its unique identifier.
    ''' </summary>
    Private Sub AddQuestionFromMainSource()

        Dim oTvwMain As IQuestionCollection
        Dim strAllNewQuestionIdentifiers() As String
        Dim iQuestion As Int32
        Dim strQuestionKey As String
        Dim NewQuestion As IQuestion

        ' Loads the main tree from the cache.
        oTvwMain = WebCache.GetValue("TvwMain")

        ' Each entry in "q" both names the main-tree question and becomes the new unique
        ' identifier.
        strAllNewQuestionIdentifiers = Request.Params("q").Split(";")

        ' Entries are handled in order, so the target tree gains them in the order given.
        For iQuestion = 0 To strAllNewQuestionIdentifiers.Length - 1

            ' For example, "Q7~2" is looked up as "Q7" and the clone receives "Q7~2" as its
            ' identifier.
            strQuestionKey = GetDecodedKey(strAllNewQuestionIdentifiers(iQuestion))

            ' Check if the question exists
            NewQuestion = oTvwMain.GetFromUniqueIdentifier(strQuestionKey)

            ' When the key is not in the main tree, a new question with only that key set is used
            ' instead.
            If IsNothing(NewQuestion) Then
                ' Should never be executed
                NewQuestion = QuestionFactory.GetQuestion
                NewQuestion.Key = strQuestionKey
            End If

            ' Cloned, as in the cached-source path, so the question kept in TvwMain is not
            ' given the new identifier and selection.
            NewQuestion = NewQuestion.Clone()
            ' Sets the full decoded entry as the clone's identifier.
            NewQuestion.SetUniqueIdentifier(GetDecodedUniqueIdentifier(strAllNewQuestionIdentifiers(iQuestion)))
            ' Applies any "onlyChk" response selection to the clone.
            ApplyResponsesSettings(NewQuestion)

            ' Add the question to the tree
            m_MyTargetTree.Add(NewQuestion)
        Next

    End Sub

    ''' <summary>
    ''' When "onlyChk" is present, replaces the question's response selection with exactly the
    ''' listed response identifiers. Without it, the question keeps whatever selection it already
    ''' had.
    ''' </summary>
    Private Sub ApplyResponsesSettings(ByRef Question As IQuestion)

        Dim strCheckedResponses() As String
        Dim myResponse As IResponse
        Dim iResponse As Int32

        ' A missing "onlyChk" compares equal to String.Empty, so nothing is changed for it either.
        If Request.Params("onlyChk") <> String.Empty Then

            ' Response identifiers are split on ";" without decoding escaped semicolons, unlike
            ' question identifiers.
            strCheckedResponses = Request.Params("onlyChk").Split(";")

            If strCheckedResponses.Length = 0 Then Exit Sub

            ' Unselect the question response
            Question.Refresh()
            ' Refreshes first and then clears the selection at every nesting level, so the
            ' selection afterwards is exactly the listed responses.
            UnSelectAllResponses(Question.Responses)

            ' Select the responses
            For iResponse = 0 To strCheckedResponses.Length - 1

                ' Search this response
                myResponse = Question.Responses.GetFromUniqueIdentifier(strCheckedResponses(iResponse))

                ' Unknown identifiers are skipped. Each found response is written back with Update
                ' so the question's collection holds the new state.
                If Not IsNothing(myResponse) Then
                    myResponse.IsSelected = True

                    ' Update the respone 
                    Question.Responses.Update(myResponse)
                End If
            Next

        End If
    End Sub

    ''' <summary> Unselect all responses </summary>
    ''' <param name="Responses"></param>
    ''' <remarks></remarks>
    Private Sub UnSelectAllResponses(ByRef Responses As IResponseCollection)
        ' Recurses through group children; an empty collection ends the recursion.
        If Responses.Count = 0 Then Exit Sub

        Dim iResponse As Int32

        ' Clears this level, then descends into each response's own children.
        For iResponse = 0 To Responses.Count - 1
            Responses(iResponse).IsSelected = False
            UnSelectAllResponses(Responses(iResponse).Responses)
        Next
    End Sub


    ''' <summary> Move question or response inside the <see cref="m_MyTargetTree"/> </summary>
    ''' <remarks></remarks>
    Private Function Insert() As Boolean

        ' Reads "bef"; the meaning of that identifier depends on whether "r" is set.
        Dim oReferenceQ As IQuestion
        Dim oReferenceR As IResponse

        ' The key before which the selected questions is inserting
        Dim strKeyOfSelectedQuestionsToInsertBefore As String
        ' "bef" is the unique identifier of the item the selection is placed before: a question in
        ' the target tree when "r" is empty, otherwise a response of the single selected question.
        strKeyOfSelectedQuestionsToInsertBefore = Request.Params("bef")
        ' False tells Add that nothing was written yet. Every other path returns True after the
        ' request has been answered.
        If strKeyOfSelectedQuestionsToInsertBefore = String.Empty Then Return False

        ' An empty "r" means questions are moved; otherwise responses are moved within one
        ' question.
        If Request.Params("r") = String.Empty Then

            ' Get the question in <see cref="m_MyTargetTree"/> where insert before of the current selected question
            oReferenceQ = m_MyTargetTree.GetFromUniqueIdentifier(strKeyOfSelectedQuestionsToInsertBefore)
            ' When the reference question is missing, the error is reported and the tree is left
            ' unchanged.
            If IsNothing(oReferenceQ) Then
                WriteError("Cannot found the question")
                Return True
            Else
                ' Inserts the selected questions before the reference question.
                m_MyTargetTree.Insert(oReferenceQ, GetSelectedQuestions)
            End If
        Else

            ' Get the current selected question
            Dim TargetQuestion As IQuestion

            ' Response moves need exactly one selected question; GetQuestionOfResponses has
            ' already written the error when it returns Nothing.
            TargetQuestion = GetQuestionOfResponses()
            If IsNothing(TargetQuestion) Then Return True

            ' Get the reference response
            oReferenceR = TargetQuestion.Responses.GetFromUniqueIdentifier(strKeyOfSelectedQuestionsToInsertBefore)

            ' When the reference response is missing, the error is reported and nothing is moved.
            If IsNothing(oReferenceR) Then
                WriteError("Cannot found response")
                Return True
            End If

            ' A top-level reference inserts into the question's own list. A nested one inserts
            ' into its parent group, which is then written back into the question's collection so
            ' the change reaches the question.
            If IsNothing(oReferenceR.ParentResponse) Then
                TargetQuestion.Responses.Insert(oReferenceR, GetSelectedResponses)
            Else
                oReferenceR.ParentResponse.Responses.Insert(oReferenceR, GetSelectedResponses)
                TargetQuestion.Responses.Update(oReferenceR.ParentResponse)
            End If

            ' Stores the changed question in the target tree.
            m_MyTargetTree.Update(TargetQuestion)

        End If

        ' Update the tree view
        UpdateTreeView()
        Return True

    End Function

    ''' <summary> Remove responses or question to the <see cref="m_MyTargetTree"/> </summary>
    ''' <remarks></remarks>
    Private Sub Remove()

        ' Deletion works on questions when "r" is empty, otherwise on responses of the single
        ' selected question.
        Dim MySelectedQuestions As IQuestionCollection
        Dim ResponsesToDelete As IResponseCollection
        Dim TargetQuestion As IQuestion

        ' An empty or missing "r" means questions are removed.
        If Request.Params("r") = String.Empty Then

            ' Remove the selected questions
            If Request.Params("q") = "ALL" Then
                ' Clear the tree
                m_MyTargetTree.Clear()

            Else
                ' "ALL" is handled by Clear, because GetSelectedQuestions would return the target
                ' tree itself and the tree would be asked to remove itself.
                MySelectedQuestions = GetSelectedQuestions()
                ' Removes only the selected questions that were found in the target tree.
                m_MyTargetTree.Remove(MySelectedQuestions)

            End If
        Else
            ' Must remove all the responses for the selected question

            ' Get the current selected question
            TargetQuestion = GetQuestionOfResponses()

            ' Get all responses to delete
            ResponsesToDelete = GetSelectedResponses()

            ' Remove the selected responses
            TargetQuestion.Responses.Remove(ResponsesToDelete)

            ' Update the question in the treeview
            m_MyTargetTree.Update(TargetQuestion)
        End If

        ' Reached on both paths, so the change is cached and success reported.
        UpdateTreeView()

    End Sub

    ''' <summary>
    ''' Applies the same new caption "n" to every selected question's ShortCaption or every selected
    ''' response's Caption; several selected items therefore all get the same text.
    ''' </summary>
    Private Sub Rename()

        ' An empty or missing "r" means question captions are changed.
        If Request.Params("r") = String.Empty Then

            ' must update the questions
            Dim SelectedQuestions As IQuestionCollection
            ' Collects the selected questions.
            SelectedQuestions = GetSelectedQuestions()
            ' Stops when no question collection is returned.
            If IsNothing(SelectedQuestions) Then Exit Sub

            Dim iQuestion As Int32
            For iQuestion = 0 To SelectedQuestions.Count - 1
                ' Gives each selected question the caption in "n".
                SelectedQuestions(iQuestion).ShortCaption = Request.Params("n")
            Next

            ' Stores each renamed question in the target tree.
            UpdateQuestions(SelectedQuestions)
        Else

            Dim SelectedResponses As IResponseCollection
            ' Collects the selected responses.
            SelectedResponses = GetSelectedResponses()
            ' Stops when no response collection is returned.
            If IsNothing(SelectedResponses) Then Exit Sub

            Dim iResponse As Int32
            For iResponse = 0 To SelectedResponses.Count - 1
                ' Gives each selected response the caption in "n".
                SelectedResponses(iResponse).Caption = Request.Params("n")
            Next

            ' Writes the renamed responses back into their question, which also stores the
            ' question in the tree.
            UpdateResponses(SelectedResponses)
        End If

        ' Caches the tree and reports success.
        UpdateTreeView()

    End Sub

    ''' <summary>
    ''' Sets response selection either for all top-level responses of the selected questions ("r" =
    ''' "ALL") or response by response from parallel lists.
    ''' </summary>
    Private Sub Check()

        If Request.Params("r") = "ALL" Then
            ' "ALL" uses a single "chkV" value for every top-level response of every selected
            ' question.
            CheckAll()
        Else
            Dim SelectedResponses As IResponseCollection
            ' Collects the selected responses.
            SelectedResponses = GetSelectedResponses()

            ' Stops when no response collection is returned.
            If IsNothing(SelectedResponses) Then Exit Sub

            Dim strArrayOfcheck() As String
            ' "chkV" runs parallel to "r". For example, r="a;b" with chkV="1;0" sets a and clears
            ' b, each value passed through Converter.ToBoolean.
            strArrayOfcheck = Request.Params("chkV").Split(";")

            ' The count is checked against the responses actually found. An unknown identifier in
            ' "r" makes the lists differ in length, and the whole request is refused.
            If strArrayOfcheck.Length <> SelectedResponses.Count Then
                WriteError("The number of checkbox states must equal of the number of responses")
                Exit Sub
            End If

            Dim iState As Int32
            For iState = 0 To strArrayOfcheck.Length - 1
                ' Applies each checkbox state to the response at the same position.
                SelectedResponses(iState).IsSelected = Converter.ToBoolean(strArrayOfcheck(iState))
            Next

            ' Update the responses
            UpdateResponses(SelectedResponses)
            ' Update the treeview in the cache
            UpdateTreeView()
        End If

    End Sub

    ''' <summary>
    ''' Only the top-level responses of each question are set; children inside groups keep their
    ''' state.
    ''' </summary>
    Private Sub CheckAll()
        Dim iQuestion As Int32
        Dim iResponse As Int32
        Dim isChecked As Boolean
        Dim SelectedQuestions As IQuestionCollection
        ' Collects the selected questions.
        SelectedQuestions = GetSelectedQuestions()

        ' Reads the one selection value used for every response.
        isChecked = Converter.ToBoolean(Request.Params("chkV"))

        For iQuestion = 0 To SelectedQuestions.Count - 1
            ' Each question is refreshed before its responses are read, so the loop works on
            ' current data.
            SelectedQuestions(iQuestion).Refresh()

            For iResponse = 0 To SelectedQuestions(iQuestion).Responses.Count - 1
                ' Sets the selection of each top-level response.
                SelectedQuestions(iQuestion).Responses(iResponse).IsSelected = isChecked
            Next
        Next

        ' Stores the questions, then caches the tree and reports success.
        UpdateQuestions(SelectedQuestions)
        UpdateTreeView()
    End Sub

    ''' <summary>
    ''' Sets the selection of DK and/or NA responses on every selected question to the value in
    ''' "chkV". Only top-level responses are visited.
    ''' </summary>
    Private Sub ChangeDKNAs(ByVal Where As eDKNA)
        Dim SelectedQuestions As IQuestionCollection

        ' Collects the selected questions.
        SelectedQuestions = GetSelectedQuestions()

        ' Stops when no question collection is returned.
        If IsNothing(SelectedQuestions) Then Exit Sub

        Dim value As Boolean
        ' CBool accepts "True"/"False" or numeric text, where "0" means False.
        value = CBool(Request.Params("chkV"))

        ' Visits each top-level response of each selected question.
        For Each q As IQuestion In SelectedQuestions
            For Each r As IResponse In q.Responses

                ' Responses of base type Other are never changed here, whatever Where says.
                If r.BaseType <> eResponseBaseType.Other Then

                    ' Check the DK
                    If (Where = eDKNA.DKNAs Or Where = eDKNA.DKs) And r.BaseType = eResponseBaseType.DK Then
                        ' Sets DK responses when Where is DKs or DKNAs.
                        r.IsSelected = value
                    End If

                    ' Check the NA
                    If (Where = eDKNA.DKNAs Or Where = eDKNA.NAs) And r.BaseType = eResponseBaseType.NA Then
                        ' Sets NA responses when Where is NAs or DKNAs.
                        r.IsSelected = value
                    End If
                End If
            Next

        Next

        ' Stores the questions, then caches the tree and reports success.
        UpdateQuestions(SelectedQuestions)
        UpdateTreeView()

    End Sub

    ''' <summary>
    ''' Wraps two or more selected responses of one question in a new group response placed where
    ''' the first selected response was. For example, A, B, C with B and C selected becomes A,
    ''' New(B, C).
    ''' </summary>
    Private Sub DoGroup()

        ' Names the question, the selection, the level holding the selection and the new group.
        Dim TargetQuestion As IQuestion
        Dim SelectedResponses As IResponseCollection
        Dim ParentGroup As IResponse
        Dim NewGroup As IResponse
        Dim bValue As Boolean

        ' Grouping needs exactly one selected question.
        TargetQuestion = GetQuestionOfResponses()
        If IsNothing(TargetQuestion) Then Exit Sub

        ' Collects the responses to group.
        SelectedResponses = GetSelectedResponses()
        If IsNothing(SelectedResponses) Then Exit Sub

        ' A group of one is refused.
        If SelectedResponses.Count < 2 Then
            WriteError("At least two responses expected")
            Exit Sub
        End If

        ' Create the new group
        ParentGroup = SelectedResponses(0).ParentResponse
        ' The new group takes its entry code from "grpEc".
        NewGroup = QuestionFactory.GetResponse
        NewGroup.EntryCode = Request.Params("grpEc")
        ' Marks the new response as a group.
        NewGroup.Type = eResponseType.Group
        ' The caption comes from the translation entry "txtNew".
        NewGroup.Caption = m_MyTranslation("txtNew")

        ' Tags the group's child collection with the question's shortcut.
        NewGroup.Responses.SharingProperties.QuestionShortcut = TargetQuestion.Shortcut


        ' Every grouped response gets the selection state given in "grpDt".
        bValue = Converter.ToBoolean(Request.Params("grpDt"))
        ' Adds each selected response to the group with that selection state.
        For Each r As IResponse In SelectedResponses
            r.IsSelected = bValue
            NewGroup.Responses.Add(r)
        Next

        ' The group is inserted before the first selected response, and only then are the
        ' originals removed, so the reference still exists when Insert runs.
        If IsNothing(ParentGroup) Then
            ' Inserts the group into the question's top-level list.
            TargetQuestion.Responses.Insert(SelectedResponses(0), NewGroup)
            ' Removes the grouped responses from the top level.
            TargetQuestion.Responses.Remove(SelectedResponses)
        Else
            ' Inserts the group into the parent group instead.
            ParentGroup.Responses.Insert(SelectedResponses(0), NewGroup)
            ' Removes the grouped responses from the parent group.
            ParentGroup.Responses.Remove(SelectedResponses)
            ' A nested change is also written back into the question's collection through the
            ' parent group.
            TargetQuestion.Responses.Update(ParentGroup)
        End If

        ' Stores the question, then caches the tree and reports success.
        m_MyTargetTree.Update(TargetQuestion)
        UpdateTreeView()

    End Sub

    ''' <summary>
    ''' Replaces each selected group response with its children at the same place. For example, A,
    ''' G(x, y), B becomes A, x, y, B.
    ''' </summary>
    Private Sub Split()

        ' Names the question, the selection and the collection of children being moved up.
        Dim TargetQuestion As IQuestion
        Dim SelectedResponses As IResponseCollection
        Dim NewGroup As IResponseCollection

        ' Splitting needs exactly one selected question.
        TargetQuestion = GetQuestionOfResponses()
        If IsNothing(TargetQuestion) Then Exit Sub

        ' Collects the groups to split.
        SelectedResponses = GetSelectedResponses()
        If IsNothing(SelectedResponses) Then Exit Sub

        ' At least one response must be selected.
        If SelectedResponses.Count = 0 Then
            WriteError("At least one response expected")
            Exit Sub
        End If

        For Each tmpResponse As IResponse In SelectedResponses
            ' An ordinary response stops the request with an error as soon as it is reached in the
            ' selection.
            If tmpResponse.Type <> eResponseType.Group Then
                WriteError("Cannot split a classical response")
                Exit Sub
            End If

            ' The children are copied into a new collection, tagged with the question's shortcut,
            ' and inserted as one block in place of the group.
            NewGroup = QuestionFactory.GetResponseCollection()
            ' Tags the children's collection with the question's shortcut.
            NewGroup.SharingProperties.QuestionShortcut = TargetQuestion.Shortcut
            ' Copies every child of the group.
            For Each tmpResp As IResponse In tmpResponse.Responses
                NewGroup.Add(tmpResp)
            Next

            ' Get the new group
            If IsNothing(tmpResponse.ParentResponse) Then

                ' Insert Into the list
                TargetQuestion.Responses.Insert(tmpResponse, NewGroup)
                ' Removes the group from the top level.
                TargetQuestion.Responses.Remove(tmpResponse)

                ' Change the parent reference
                For iTmp As Integer = 0 To TargetQuestion.Responses.Count - 1
                    TargetQuestion.Responses(iTmp).ParentResponse = Nothing
                Next

            Else
                ' A nested group is replaced in its parent instead.
                Dim Root As IResponse

                ' Get the root of this reponse
                Root = TargetQuestion.Responses.GetFromUniqueIdentifier(tmpResponse.ParentResponse.UniqueIdentifier)

                ' The parent is found again in the question's own collection, so the changes below
                ' go to the question's copy.
                Root.Responses.Insert(tmpResponse, NewGroup)
                ' Removes the group from its parent.
                Root.Responses.Remove(tmpResponse)

                ' Every child of the parent, including the moved ones, is pointed at that parent.
                For iTmp As Integer = 0 To Root.Responses.Count - 1
                    Root.Responses(iTmp).ParentResponse = Root
                Next

                ' Writes the changed parent back into the question.
                TargetQuestion.Responses.Update(Root)
            End If

        Next

        ' Stores the question, then caches the tree and reports success.
        m_MyTargetTree.Update(TargetQuestion)
        UpdateTreeView()
    End Sub

    ''' <summary>
    ''' Replaces the clipboard tree with clones of the selected questions from "tvwSrc". The clones
    ''' keep their source unique identifiers, so a later Paste can map them to new ones through
    ''' "iQ".
    ''' </summary>
    Private Sub Copy()

        ' Names the source tree, the identifiers to copy and the clone being built.
        Dim strTvwSource As String
        Dim TvwSource As IQuestionCollection
        Dim strArrayOfQuestionToCopy() As String
        Dim OriginalQuestion As IQuestion
        Dim NewQuestion As IQuestion
        Dim iElement As Int32

        ' Remove old copy
        m_MyTargetTree.Clear()

        ' Get the clipboard
        strTvwSource = Request.Params("tvwSrc")

        ' A missing or empty source name is refused.
        If String.IsNullOrEmpty(strTvwSource) Then
            WriteError("Cannot found the source tree")
            Exit Sub
        End If

        ' Loads the source tree from the cache.
        TvwSource = WebCache.GetValue(strTvwSource)
        If IsNothing(TvwSource) Then
            WriteError("Cannot found the source tree")
            Exit Sub
        End If

        ' Reads the ";"-separated identifiers of the questions to copy.
        strArrayOfQuestionToCopy = Request.Params("q").Split(";")

        ' Each entry is decoded before the lookup, so escaped semicolons match the identifiers
        ' held in the tree.
        For iElement = 0 To strArrayOfQuestionToCopy.Length - 1

            ' Get the question from cache
            OriginalQuestion = TvwSource.GetFromUniqueIdentifier(GetDecodedUniqueIdentifier(strArrayOfQuestionToCopy(iElement)))

            ' Identifiers not in the source tree are skipped.
            If Not IsNothing(OriginalQuestion) Then
                ' A clone is stored so later edits to the source do not change the clipboard.
                NewQuestion = OriginalQuestion.Clone()
                ' Applies any "onlyChk" selection to the clone before it enters the clipboard.
                ApplyResponsesSettings(NewQuestion)
                ' Adds the clone to the clipboard.
                m_MyTargetTree.Add(NewQuestion)
            End If


        Next

        ' Caches the clipboard and reports success.
        UpdateTreeView()

    End Sub

    ''' <summary>
    ''' Adds clipboard questions to the target tree. Unlike the panel caches, the clipboard is not
    ''' emptied, so the same content can be pasted again.
    ''' </summary>
    Private Sub Paste()

        ' Clones the clipboard questions named in "q" and "iQ" into the target tree.
        AddQuestionFromCachedSource("TvwClipBoard")
        ' Caches the target tree and reports success.
        UpdateTreeView()

    End Sub

    ''' <summary>
    ''' Copies the response structure of one closed source question ("prSrc" in tree "tvwSrc") onto
    ''' each selected question of the target tree.
    ''' </summary>
    Private Sub PastePresentation()

        ' Names the source tree, the source question's key and the source question itself.
        Dim strSourceTvwName As String
        Dim strKeySource As String
        Dim SourceTreeView As IQuestionCollection
        Dim SourceQuestion As IQuestion

        ' Get the name of the source treeview
        strSourceTvwName = Request.Params("tvwSrc")

        ' the name must be defined
        If strSourceTvwName = String.Empty Then
            WriteError("The source was not defined")
            Exit Sub
        End If

        ' Get the question
        strKeySource = GetDecodedKey(Request.Params("prSrc"))

        ' The key of the presentation question must be defined
        If strKeySource = String.Empty Then
            WriteError("Cannot found the question")
            Exit Sub
        End If


        ' Starts with no source question.
        SourceQuestion = Nothing
        ' When source and target are the same tree, the in-memory target is used, so the question
        ' is read from the tree this request changes.
        If m_strTargetTreeName = strSourceTvwName Then
            ' The source tree-view is the target
            SourceQuestion = m_MyTargetTree.GetFromUniqueIdentifier(strKeySource)
        Else
            ' Loads the other source tree from the cache.
            SourceTreeView = WebCache.GetValue(strSourceTvwName)

            ' A missing source tree is refused.
            If IsNothing(SourceTreeView) Then
                WriteError("Cannot found the source tree")
                Exit Sub
            End If

            ' Finds the source question by its key.
            SourceQuestion = SourceTreeView.GetFromUniqueIdentifier(strKeySource)
        End If

        ' A missing source question is refused.
        If IsNothing(SourceQuestion) Then
            WriteError("Cannot found the question")
            Exit Sub
        Else
            ' Update this question
            SourceQuestion.Refresh()
            ' An open source question reports success without changing any target question.
            If SourceQuestion.IsClosed = False Then
                ' Write success
                WriteSuccess()
                Exit Sub
            End If
        End If

        ' Applies the presentation to each selected question in turn.
        For Each TargetQuestion As IQuestion In GetSelectedQuestions()
            PastePresentation(SourceQuestion, TargetQuestion)
        Next

        ' Update the tree view
        UpdateTreeView()

    End Sub

    ''' <summary> Paste the presentation to the question in the target </summary>
    ''' <param name="Source"></param>
    ''' <param name="Target"></param>
    ''' <remarks></remarks>
    Private Sub PastePresentation(ByVal Source As IQuestion, ByVal Target As IQuestion)

        ' Update the target question
        Target.Refresh()

        ' Paste presentation only for close questions

        If Target.IsClosed = True Then

            ' Get the original responses of the target question
            Dim OriginalResponses As IResponseCollection
            ' Builds a collection holding the target question's current responses, used below to
            ' keep their Ids and to find the responses the new layout leaves out.
            OriginalResponses = QuestionFactory.GetResponseCollection()
            ' Loads the target question's existing responses into that collection.
            OriginalResponses.LoadFromQuestion(Target, False)

            ' Clean the responses but save speciales responses (others, DK, NA, group without entrycode)
            Target.Responses = PastePresentationOfResponse(Source.Responses, OriginalResponses)

            ' Add the spéciales responses
            For Each tmp As IResponse In OriginalResponses
                ' The original is looked up by entry code to see whether the new layout already
                ' contains it.
                If IsNothing(Target.Responses.GetFromUniqueIdentifier(tmp.EntryCode)) Then
                    Dim newResponse As IResponse
                    ' Builds a fresh copy of the missing original response.
                    newResponse = GetCopyOfResponse(tmp)
                    ' Keeps the original response's Id on the copy.
                    newResponse.Id = tmp.Id
                    ' The appended response starts unselected.
                    newResponse.IsSelected = False
                    ' Adds the copy at the end of the target's responses.
                    Target.Responses.Add(newResponse)
                End If
            Next

            ' Update the target question in the cache
            m_MyTargetTree.Update(Target)

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the source response tree recursively, keeping the source order. For example, source
    ''' leaves 1, 2, 3 against a target holding 1 and 3 give 1, 3, each with the target's Id.
    ''' </summary>
    Private Function PastePresentationOfResponse(ByVal ResponsesSource As IResponseCollection, ByVal OriginalTargetResponses As IResponseCollection) As IResponseCollection

        ' Starts a new collection for this level.
        Dim TargetResponses As IResponseCollection
        ' Gets an empty response collection from QuestionFactory.
        TargetResponses = QuestionFactory.GetResponseCollection

        ' Walks the source responses in order.
        For Each r As IResponse In ResponsesSource

            ' Create the new response
            Dim newResponse As IResponse
            ' Starts with no response for this entry.
            newResponse = Nothing

            ' Clean non group responses
            If r.Responses.Count = 0 Then
                Dim tmpResponse As IResponse
                ' Finds the target's original response with the same entry code.
                tmpResponse = OriginalTargetResponses.GetFromUniqueIdentifier(r.EntryCode)
                ' A leaf is dropped when the target has no response with its entry code and it
                ' carries no script.
                If IsNothing(tmpResponse) And r.Script = String.Empty Then
                    ' Continue
                    Continue For
                Else
                    ' Builds a fresh copy of the source leaf.
                    newResponse = GetCopyOfResponse(r)
                    If Not IsNothing(tmpResponse) Then
                        ' A matched leaf takes the target's Id; a leaf kept only for its script
                        ' keeps no Id from the target.
                        newResponse.Id = tmpResponse.Id
                    End If
                End If
            Else
                ' Responses with children are always kept, even if every child is dropped.
                newResponse = GetCopyOfResponse(r)
                ' Add children
                newResponse.Responses = PastePresentationOfResponse(r.Responses, OriginalTargetResponses)
            End If

            ' Adds the built response to this level.
            TargetResponses.Add(newResponse)

        Next

        ' Returns the rebuilt level to its caller.
        Return TargetResponses

    End Function

    ''' <summary>
    ''' Builds a new response from QuestionFactory with the source's entry code, type, caption,
    ''' selection and script. Id and children are not copied, so callers set the Id and fill group
    ''' children themselves.
    ''' </summary>
    Private Function GetCopyOfResponse(ByVal ResponseSource As IResponse) As IResponse

        Dim tmpResponse As IResponse
        ' Gets an empty response from QuestionFactory.
        tmpResponse = QuestionFactory.GetResponse()

        ' Copies the entry code, type and caption.
        tmpResponse.EntryCode = ResponseSource.EntryCode
        tmpResponse.Type = ResponseSource.Type
        tmpResponse.Caption = ResponseSource.Caption

        ' Copy properties
        tmpResponse.Properties = ResponseSource.Properties.Clone()
        tmpResponse.Formatting = ResponseSource.Formatting.Clone()

        ' Copies the selection and script.
        tmpResponse.IsSelected = ResponseSource.IsSelected
        tmpResponse.Script = ResponseSource.Script
        tmpResponse.Settings = ResponseSource.Settings.Clone()

        ' Returns the new response.
        Return tmpResponse

    End Function

    ''' <summary> Initialize the traget treeview </summary>
    ''' <param name="Action">the action wanted</param>
    ''' <remarks></remarks>
    Private Sub InitTargetTreeView(ByVal Action As String)

        ' Get the name of the target tree view
        If Action = "cpy" Then
            ' A copy always writes to the clipboard tree, whatever "tvw" says.
            m_strTargetTreeName = "TvwClipBoard"
        Else
            ' Other actions name their target tree in "tvw".
            m_strTargetTreeName = Request.Params("tvw")
        End If

        ' Get the name of the target tree view
        If m_strTargetTreeName = String.Empty Then
            WriteError("The target was not defined.")
            Return
        End If


        ' Get the target tree view
        m_MyTargetTree = WebCache.GetValue(m_strTargetTreeName)
        ' When the tree is missing, m_MyTargetTree stays Nothing and Page_Load runs no tree
        ' operation.
        If IsNothing(m_MyTargetTree) Then
            WriteError("Cannot found the target tree.")
            Return
        End If

    End Sub

    ''' <summary> Return a collection of the current selected question for the current <see cref="AsynchTreeView"/></summary>
    ''' <returns>A collection of the current selected question for the current id <seealso cref="m_MyTargetTree"/></returns>
    ''' <remarks></remarks>
    Private Function GetSelectedQuestions() As IQuestionCollection

        ' Names the identifier list, the result collection and the question being looked up.
        Dim strArrayOfSelectedquestions() As String
        Dim CollectionOfSelectedQuestions As IQuestionCollection
        Dim MyQuestion As IQuestion
        Dim iQuestion As Int32

        ' "ALL" returns the target tree object itself, not a new collection holding its questions.
        If Request.Params("q") = "ALL" Then
            Return m_MyTargetTree
        End If

        ' Starts an empty collection for the selection.
        CollectionOfSelectedQuestions = QuestionFactory.GetCollection()

        ' Get all keys
        strArrayOfSelectedquestions = Request.Params("q").Split(";")

        For iQuestion = 0 To strArrayOfSelectedquestions.Length - 1
            ' Empty entries, such as the one after a trailing ";", are ignored.
            If strArrayOfSelectedquestions(iQuestion) = String.Empty Then Continue For

            ' Looks up each decoded identifier in the target tree.
            MyQuestion = m_MyTargetTree.GetFromUniqueIdentifier(GetDecodedUniqueIdentifier(strArrayOfSelectedquestions(iQuestion)))

            ' If the question es nothing and if the target is the main source than skip this question
            If IsNothing(MyQuestion) And m_strTargetTreeName <> "TvwMain" Then
                Continue For
            End If

            ' In the main tree, an unknown identifier gives a new question built from its key part
            ' and refreshed.
            If IsNothing(MyQuestion) Then
                ' Should never be executed
                MyQuestion = QuestionFactory.GetQuestion
                ' Gives it the key part of the entry, the text before the first "~".
                MyQuestion.Key = GetDecodedKey(strArrayOfSelectedquestions(iQuestion))
                ' Loads the new question's data.
                MyQuestion.Refresh()
            End If

            ' Adds the found or built question to the selection.
            If Not IsNothing(MyQuestion) Then CollectionOfSelectedQuestions.Add(MyQuestion)
        Next

        ' Returns the selected questions in the order given in "q".
        Return CollectionOfSelectedQuestions

    End Function

    ''' <summary> Get the current selected question which have responses to manage </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetQuestionOfResponses() As IQuestion

        ' Names the selected questions and the single question returned.
        Dim MyQColl As IQuestionCollection
        Dim MyQCollFirstQuestion As IQuestion

        ' Get the question
        MyQColl = GetSelectedQuestions()
        ' Reports an error when no collection is returned.
        If IsNothing(MyQColl) Then
            WriteError("Cannot found the question")
            Return Nothing
        End If

        ' Zero or several selected questions are refused, because responses belong to one
        ' question.
        If MyQColl.Count <> 1 Then
            WriteError("Only one question expected")
            Return Nothing
        End If

        ' Takes the single selected question.
        MyQCollFirstQuestion = MyQColl(0)
        ' Refreshed here, so every caller works on the question's current responses.
        MyQCollFirstQuestion.Refresh()

        ' Returns the refreshed question.
        Return MyQCollFirstQuestion

    End Function

    ''' <summary>
    ''' Returns either the selected question's own response collection ("r" = "ALL") or a new
    ''' collection holding the listed responses found anywhere in that question.
    ''' </summary>
    Private Function GetSelectedResponses() As IResponseCollection

        ' Names the question, the result collection and the identifier list.
        Dim TargetQuestion As IQuestion
        Dim SelectedResponses As IResponseCollection
        Dim strResponses() As String
        Dim iResponse As Int32

        ' Get the current selected question
        TargetQuestion = GetQuestionOfResponses()

        ' Stops when no single question was found.
        If IsNothing(TargetQuestion) Then Return Nothing

        ' "ALL" returns the question's own collection, so changes to it act on the question
        ' directly.
        If Request.Params("r") = "ALL" Then
            Return TargetQuestion.Responses
        End If

        ' Get the selected responses
        SelectedResponses = QuestionFactory.GetResponseCollection
        ' Tagged with the question's shortcut, like other response collections built here.
        SelectedResponses.SharingProperties.QuestionShortcut = TargetQuestion.Shortcut
        ' Reads the ";"-separated response identifiers in "r".
        strResponses = Request.Params("r").Split(";")

        ' Walks the listed identifiers in order.
        For iResponse = 0 To strResponses.Length - 1
            Dim strCurrentResponse As String

            ' Takes the current identifier.
            strCurrentResponse = strResponses(iResponse)

            ' Not empty
            If strCurrentResponse <> String.Empty Then
                Dim myResponse As IResponse
                Dim parentofMyResponse As IResponse

                ' Looks up the response in the selected question.
                myResponse = TargetQuestion.Responses.GetFromUniqueIdentifier(strCurrentResponse)

                ' Add
                If Not IsNothing(myResponse) Then
                    ' Get the parent
                    parentofMyResponse = myResponse.ParentResponse

                    ' Adds the found response to the selection.
                    SelectedResponses.Add(myResponse)
                    ' The parent is set again on the added entry, so callers such as Insert,
                    ' DoGroup and Split still see where the response sits in the question.
                    SelectedResponses(SelectedResponses.Count - 1).ParentResponse = parentofMyResponse
                End If
            End If
        Next

        Return SelectedResponses

    End Function

    ''' <summary> Update all questions in <see cref="m_MyTargetTree"/> cache variable </summary>
    ''' <param name="Questions">collection of questions</param>
    ''' <remarks></remarks>
    Private Sub UpdateQuestions(ByVal Questions As IQuestionCollection)
        ' Writes each question back into the target tree.
        For Each q As IQuestion In Questions
            m_MyTargetTree.Update(q)
        Next
    End Sub

    ''' <summary>
    ''' Writes changed responses back into the single selected question and stores that question.
    ''' For the main tree, it removes the question instead once all of its top-level responses are
    ''' selected.
    ''' </summary>
    Private Sub UpdateResponses(ByVal Responses As IResponseCollection)

        Dim tmpQuestion As IQuestion

        ' Gets the selected question again through GetQuestionOfResponses, which also refreshes
        ' it.
        tmpQuestion = GetQuestionOfResponses()

        ' Does nothing when no single question was found.
        If Not IsNothing(tmpQuestion) Then
            ' Update the responses
            For Each r As IResponse In Responses
                ' Writes each changed response into the question.
                tmpQuestion.Responses.Update(r)
            Next

            ' if main source and all responses are checked than remove the question of the tree
            If m_strTargetTreeName = "TvwMain" Then

                Dim hasRemove As Boolean
                ' Starts by assuming the question should be removed.
                hasRemove = True

                ' Only top-level responses are checked, and a question with no responses counts as
                ' fully selected. For example, three responses all selected remove the question
                ' from "TvwMain".
                For Each r As IResponse In tmpQuestion.Responses
                    ' One unselected response keeps the question.
                    If r.IsSelected = False Then
                        hasRemove = False
                        Exit For
                    End If
                Next

                ' A fully selected question is taken out of the main tree.
                If hasRemove Then
                    Dim TmpQuestionInMainCSource As IQuestion
                    ' Finds the question in the main tree by its unique identifier.
                    TmpQuestionInMainCSource = m_MyTargetTree.GetFromUniqueIdentifier(tmpQuestion.UniqueIdentifier)

                    ' Removes it only if it is there.
                    If Not IsNothing(TmpQuestionInMainCSource) Then m_MyTargetTree.Remove(TmpQuestionInMainCSource)

                    ' Returns right after removal, so the question is not added back below.
                    Exit Sub
                End If
            End If

            ' Add the question to the main source if it is missing, otherwise update it

            If m_strTargetTreeName = "TvwMain" And IsNothing(m_MyTargetTree.GetFromUniqueIdentifier(tmpQuestion.UniqueIdentifier)) Then
                ' Adds the question back to the main tree.
                m_MyTargetTree.Add(tmpQuestion)
            Else
                ' Updates the question already in the tree.
                m_MyTargetTree.Update(tmpQuestion)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Stores the tree in the cache before replying, because WriteSuccess ends the request and
    ''' nothing after it would run.
    ''' </summary>
    Private Sub UpdateTreeView()

        ' Writes the tree to the cache under its name.
        WebCache.SetValue(m_strTargetTreeName, m_MyTargetTree)
        ' Walks the stored tree before the success reply is written.
        WriteInDebugger()
        ' Sends the success reply and ends the request.
        WriteSuccess()

    End Sub

    ''' <summary>
    ''' Writes &lt;r id="0"&gt;&lt;/r&gt; and ends the request; the client reads the id as the
    ''' status.
    ''' </summary>
    Private Sub WriteSuccess()
        ' Formats the success element with id 0 and no message.
        Response.Write(String.Format(RESPONSE_FORMAT, 0, String.Empty))
        ' Ends the request after the reply.
        Response.End()
    End Sub

    ''' <summary>
    ''' Writes &lt;r id="1"&gt;message&lt;/r&gt; with the message HTML-encoded and ends the request,
    ''' so no step after an error runs.
    ''' </summary>
    Private Sub WriteError(ByVal Message As String)
        ' Formats the error element with id 1 and the encoded message.
        Response.Write(String.Format(RESPONSE_FORMAT, 1, Converter.HTMLEncode(Message)))
        ' Ends the request after the reply.
        Response.End()
    End Sub

    ''' <summary>
    ''' Refreshes every question in the target tree and walks all of its nested responses.
    ''' </summary>
    Private Sub WriteInDebugger()
        ' Visits each question in the target tree.
        For Each currentQuestion As IQuestion In m_MyTargetTree
            ' Refreshes the question before its responses are walked.
            currentQuestion.Refresh()
            ' Walks the question's responses and their children.
            WriteResponsesInDebugger(currentQuestion.Responses)

        Next
    End Sub

    ''' <summary>
    ''' Recurses through nested group responses, reading each response's parent caption on the way;
    ''' an empty collection ends the recursion.
    ''' </summary>
    Private Sub WriteResponsesInDebugger(ByVal Responses As IResponseCollection)
        If Responses.Count = 0 Then Exit Sub

        ' Holds the last parent caption seen.
        Dim strParentResponse As String
        strParentResponse = ""
        ' Visits each response at this level.
        For Each tmpResponse As IResponse In Responses
            ' Reads the parent caption only when the response has a parent.
            If Not IsNothing(tmpResponse.ParentResponse) Then
                strParentResponse = tmpResponse.ParentResponse.Caption
            End If
            ' Descends into the response's children.
            WriteResponsesInDebugger(tmpResponse.Responses)
        Next
    End Sub

    ''' <summary> Decode all characters </summary>
    ''' <param name="Key">the key to decode characters</param>
    ''' <returns>Key without special characters </returns>
    ''' <remarks></remarks>
    Private Function GetDecodedKey(ByVal Key As String) As String
        ' Decodes first and then cuts at the first "~", so the escape sequence cannot split the
        ' key. For example, "A~#SEMI~COLON#~B~2" becomes "A;B~2" and then "A;B".
        Return GetDecodedUniqueIdentifier(Key).Split("~"c)(0)
    End Function

    Private Function GetDecodedUniqueIdentifier(ByVal Key As String) As String
        ' Semicolons inside an identifier are sent escaped, because ";" separates list entries.
        ' This turns each escape back into ";".
        Return Key.Replace("~#SEMI~COLON#~", ";")
    End Function

End Class
