Imports SyvonixSurvey.Data

Namespace SyvonixSurvey

    ''' <summary>A question of the data file ("Q&lt;id&gt;", Key the id that packages keep); its responses are "Q&lt;id&gt;R&lt;value&gt;", their
    ''' entry code the value. In a tree its UniqueIdentifier may be "Q&lt;id&gt;~suffix"; blank questions load by Key ("Q&lt;id&gt;" or the id).</summary>
    <Serializable> Friend Class Question
        Implements IQuestion

        ''' <summary>
        ''' Not serialized, so a serialized copy arrives without it; Clone sets it back, and Refresh
        ''' looks it up again only while _type is Nothing as well.
        ''' </summary>
        <NonSerialized> Private _item As DataItem
        Private _id As Integer
        ''' <summary>
        ''' _type is the data file's type text, parsed by Type; _uid Nothing means the default
        ''' identifier "Q&lt;id&gt;".
        ''' </summary>
        Private _shortcut, _caption, _type, _uid As String
        Private _responses As IResponseCollection

        ''' <summary>
        ''' A blank question: Key or Id must be set so that Refresh can find its data in the open
        ''' survey.
        ''' </summary>
        Friend Sub New()
        End Sub

        Friend Sub New(ByVal item As DataItem)
            Fill(item)
        End Sub

        Private Sub Fill(ByVal item As DataItem)
            _item = item
            _id = item.Id
            _shortcut = item.Shortcut
            _caption = item.Name
            _type = item.Type
            ' Key is set only while it is "", so a Key a caller gave a blank question before
            ' Refresh survives filling.
            If Key = "" Then Key = CStr(item.Id)
            ' ShortCaption is tested for Nothing, not "", so an empty short caption set by a
            ' caller is kept.
            If ShortCaption Is Nothing Then ShortCaption = item.Name
        End Sub

        Public Property Key As String = "" Implements IQuestion.Key
        Public Property ShortCaption As String Implements IQuestion.ShortCaption

        Public Property Id As Integer Implements IQuestion.Id
            Get
                Return _id
            End Get
            Set(ByVal value As Integer)
                ' Changing Id changes the default UniqueIdentifier and the prefix of responses
                ' built afterwards, not of those already built.
                _id = value
            End Set
        End Property

        Public ReadOnly Property UniqueIdentifier As String Implements IQuestion.UniqueIdentifier
            Get
                ' The two-argument If falls back only when _uid is Nothing, so an empty string set
                ' through SetUniqueIdentifier stays empty; Id 12 with no override gives "Q12".
                Return If(_uid, "Q" & _id)
            End Get
        End Property

        Public Sub SetUniqueIdentifier(ByVal id As String) Implements IQuestion.SetUniqueIdentifier
            _uid = id
        End Sub

        Public ReadOnly Property Shortcut As String Implements IQuestion.Shortcut
            Get
                Return _shortcut
            End Get
        End Property

        Public ReadOnly Property Caption As String Implements IQuestion.Caption
            Get
                Return _caption
            End Get
        End Property

        ''' <summary>single, multiple, numeric or open.</summary>
        Public ReadOnly Property Type As eQuestionType Implements IQuestion.Type
            Get
                ' Parsing ignores case, so "single" becomes [Single]; this getter does not call
                ' Refresh, and Enum.Parse throws on a Nothing _type, so a blank question must be
                ' refreshed first.
                Return [Enum].Parse(GetType(eQuestionType), _type, True)
            End Get
        End Property

        Public ReadOnly Property IsClosed As Boolean Implements IQuestion.IsClosed
            Get
                ' Refresh lets a blank question pick up its type before the test.
                Refresh()
                ' Exact, case-sensitive comparison with the lower-case names, while Type parses
                ' without regard to case.
                Return _type = "single" OrElse _type = "multiple"
            End Get
        End Property

        Public Property Responses As IResponseCollection Implements IQuestion.Responses
            Get
                ' After Refresh the collection exists, empty when no data was found.
                Refresh()
                Return _responses
            End Get
            Set(ByVal value As IResponseCollection)
                ' Setting Nothing makes the next read rebuild the collection from the data.
                _responses = value
            End Set
        End Property

        ''' <summary>Finds the data of a blank question by Key (or Id) in the open survey, and builds the responses when not built yet.</summary>
        Public Sub Refresh() Implements IQuestion.Refresh
            ' Only a question with neither data nor type, a blank one, is looked up, in the survey
            ' the application context holds open.
            If _item Is Nothing AndAlso _type Is Nothing Then
                Dim survey As Survey = TryCast(SyvonixCommon.AppContext.GetSurvey(), Survey)
                Dim data As SurveyDataFile = If(survey Is Nothing, Nothing, survey.Data())
                ' The first data question matches when Key is "Q<id>" or "<id>", or its id equals
                ' _id: Key "Q12" or "12" finds question 12.
                Dim item As DataItem = If(data Is Nothing, Nothing, data.Questions.FirstOrDefault(Function(q) "Q" & q.Id = Key OrElse CStr(q.Id) = Key OrElse q.Id = _id))
                If item IsNot Nothing Then Fill(item)
            End If
            ' Built once; a collection later emptied or edited is kept as it is.
            If _responses Is Nothing Then
                _responses = New ResponseCollection()
                ' LoadFromQuestion calls DataResponses, which calls Refresh only while _item is
                ' Nothing, and this line runs only with _item set, so no recursion arises; without
                ' data the collection stays empty.
                If _item IsNot Nothing Then _responses.LoadFromQuestion(Me, False)
            End If
        End Sub

        ''' <summary>
        ''' Fresh Response objects on each call, separate from those held in Responses.
        ''' </summary>
        Friend Function DataResponses() As IEnumerable(Of IResponse)
            If _item Is Nothing Then Refresh()
            If _item Is Nothing Then Return New IResponse() {}
            ' Question 12 with data response 3 gives UniqueIdentifier "Q12R3" and entry code and
            ' value "3"; an empty response type gives Normal, any other is parsed by name with
            ' case respected and throws if no member matches.
            Return _item.Responses.Select(Function(r) New Response("Q" & _id & "R", CStr(r.Id)) With {.Caption = r.Name, .Value = CStr(r.Id), .Id = r.Id,
                .BaseType = If(r.Type = "", eResponseBaseType.Normal, [Enum].Parse(GetType(eResponseBaseType), r.Type))})
        End Function

        ''' <summary>A deep copy (responses and ids included).</summary>
        Public Function Clone() As IQuestion Implements IQuestion.Clone
            ' Refresh first so that the serialized copy carries the data fields and responses.
            Refresh()
            ' The serializer copies the object graph, responses included; _item is not serialized,
            ' so it is set back and shared with the original.
            Dim copy As Question = SyvonixCommon.SerializerBase(Of Question).Copy(Me)
            copy._item = _item
            Return copy
        End Function
    End Class

    <Serializable> Friend Class Response
        Implements IResponse

        ''' <summary>
        ''' With an empty prefix, as QuestionFactory.GetResponse passes, UniqueIdentifier is the
        ''' entry code alone.
        ''' </summary>
        Friend Sub New(ByVal prefix As String, ByVal entryCode As String)
            _prefix = prefix
            Me.EntryCode = entryCode
            ' Children added to this collection get this response as their ParentResponse.
            _responses = New ResponseCollection(Me)
        End Sub

        Private ReadOnly _prefix As String
        Private _responses As IResponseCollection

        ''' <summary>"Q&lt;id&gt;R" and the entry code (the value) for a data response; the entry code alone for others (groups).</summary>
        Public ReadOnly Property UniqueIdentifier As String Implements IResponse.UniqueIdentifier
            Get
                Return _prefix & EntryCode
            End Get
        End Property
        Public Property EntryCode As String Implements IResponse.EntryCode
        Public Property Caption As String = "" Implements IResponse.Caption
        Public Property Value As String = "" Implements IResponse.Value
        Public Property Id As Integer Implements IResponse.Id
        Public Property IsSelected As Boolean = True Implements IResponse.IsSelected
        Public Property Type As eResponseType Implements IResponse.Type
        ''' <summary>Normal, or DK / NA as the data file marks the response.</summary>
        Public Property BaseType As eResponseBaseType Implements IResponse.BaseType
        Public Property Script As String = "" Implements IResponse.Script
        Public Property ParentResponse As IResponse Implements IResponse.ParentResponse
        ''' <summary>
        ''' Each response gets its own settings, properties and formatting objects.
        ''' </summary>
        Public Property Settings As New ResponseSettings() Implements IResponse.Settings
        Public Property Properties As New ItemProperties() Implements IResponse.Properties
        Public Property Formatting As New ResponseFormatting() Implements IResponse.Formatting

        Public Property Responses As IResponseCollection Implements IResponse.Responses
            Get
                Return _responses
            End Get
            Set(ByVal value As IResponseCollection)
                _responses = value
                ' The assigned collection's responses are reparented to this one; a Nothing value
                ' throws in the loop.
                For Each r As IResponse In value
                    r.ParentResponse = Me
                Next
            End Set
        End Property
    End Class

    ''' <summary>Items found and replaced by their unique identifier.</summary>
    <Serializable> Friend MustInherit Class KeyedList(Of T As Class)
        Implements IEnumerable(Of T)

        ''' <summary>
        ''' Keeps insertion order; Add does not check keys, so duplicates are possible and Find
        ''' returns the first.
        ''' </summary>
        Protected ReadOnly Items As New List(Of T)

        Protected MustOverride Function KeyOf(ByVal item As T) As String

        Public Function Find(ByVal key As String) As T
            ' Nothing when no item has that key.
            Return Items.FirstOrDefault(Function(i) KeyOf(i) = key)
        End Function

        Public Sub Replace(ByVal item As T)
            ' A match is replaced in place, keeping its position; otherwise the item is appended.
            Dim index As Integer = Items.FindIndex(Function(i) KeyOf(i) = KeyOf(item))
            If index >= 0 Then Items(index) = item Else Items.Add(item)
        End Sub

        ''' <summary>Moves (or inserts) the items just before the item keyed so; at the end when it is not found.</summary>
        Protected Sub MoveBefore(ByVal before As T, ByVal moved As IEnumerable(Of T))
            ' The moved items are materialized once, before Items changes.
            Dim list As List(Of T) = moved.ToList()
            ' Removing them first makes this a move rather than a copy; if before is among them,
            ' its key is gone and they land at the end. A,B,C,D with D moved before B gives
            ' A,D,B,C.
            Items.RemoveAll(Function(i) list.Any(Function(m) KeyOf(m) = KeyOf(i)))
            Dim index As Integer = Items.FindIndex(Function(i) KeyOf(i) = KeyOf(before))
            Items.InsertRange(If(index < 0, Items.Count, index), list)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            ' A copy of the list is enumerated, so the collection can be changed during a For Each
            ' over it.
            Return Items.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    <Serializable> Friend Class ResponseCollection
        Inherits KeyedList(Of IResponse)
        Implements IResponseCollection

        ''' <summary>
        ''' Given as ParentResponse to responses added or inserted here; Nothing for a question's
        ''' top-level collection.
        ''' </summary>
        Private ReadOnly _owner As IResponse

        Friend Sub New(Optional ByVal owner As IResponse = Nothing)
            _owner = owner
        End Sub

        Friend Sub New(ByVal responses As IEnumerable(Of IResponse))
            Me.New()
            ' Unlike Add, these responses keep their ParentResponse as it was.
            Items.AddRange(responses)
        End Sub

        Protected Overrides Function KeyOf(ByVal item As IResponse) As String
            Return item.UniqueIdentifier
        End Function

        Public ReadOnly Property SharingProperties As New SharingProperties() Implements IResponseCollection.SharingProperties

        Public ReadOnly Property Count As Integer Implements IResponseCollection.Count
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As IResponse Implements IResponseCollection.Item
            Get
                Return Items(index)
            End Get
        End Property

        ''' <summary>Searches the groups too.</summary>
        Public Function GetFromUniqueIdentifier(ByVal key As String) As IResponse Implements IResponseCollection.GetFromUniqueIdentifier
            For Each r As IResponse In Items
                ' Each level is checked by identifier or entry code before descending into that
                ' response's group, depth first: key "3" finds "Q12R3".
                Dim found As IResponse = If(KeyOf(r) = key OrElse r.EntryCode = key, r, r.Responses.GetFromUniqueIdentifier(key))
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        Public Function GetResponsesToList() As IList(Of IResponse) Implements IResponseCollection.GetResponsesToList
            ' Returns the inner list itself, so changes made through it bypass ParentResponse
            ' handling.
            Return Items
        End Function

        Public Sub Update(ByVal response As IResponse) Implements IResponseCollection.Update
            ' Replaces a response with the same identifier anywhere in the tree; if none exists,
            ' it is appended at the top level.
            If Not Replaced(response) Then Add(response)
        End Sub

        Private Function Replaced(ByVal response As IResponse) As Boolean
            Dim index As Integer = Items.FindIndex(Function(i) KeyOf(i) = KeyOf(response))
            ' Both statements after Then run only when a match is found.
            If index >= 0 Then Items(index) = response : Return True
            ' Descends into each group, stopping at the first replacement; the DirectCast needs
            ' child collections of type ResponseCollection.
            Return Items.Any(Function(r) DirectCast(r.Responses, ResponseCollection).Replaced(response))
        End Function

        Public Sub Add(ByVal response As IResponse) Implements IResponseCollection.Add
            Items.Add(response)
            ' No duplicate check; the response is reparented to this collection's owner.
            response.ParentResponse = _owner
        End Sub

        Public Sub Insert(ByVal before As IResponse, ByVal items As IResponseCollection) Implements IResponseCollection.Insert
            ' Responses already present move rather than duplicate.
            MoveBefore(before, items)
            For Each r As IResponse In items
                r.ParentResponse = _owner
            Next
        End Sub

        Public Sub Insert(ByVal before As IResponse, ByVal item As IResponse) Implements IResponseCollection.Insert
            MoveBefore(before, {item})
            item.ParentResponse = _owner
        End Sub

        Public Sub Remove(ByVal items As IResponseCollection) Implements IResponseCollection.Remove
            For Each r As IResponse In items
                Remove(r)
            Next
        End Sub

        ''' <summary>Removes the response from this level, or else from the groups.</summary>
        Public Sub Remove(ByVal response As IResponse) Implements IResponseCollection.Remove
            ' Every response with that identifier is removed at this level; only if none matched
            ' are the groups searched, each applying the same rule.
            If Items.RemoveAll(Function(i) KeyOf(i) = KeyOf(response)) = 0 Then
                For Each r As IResponse In Items
                    r.Responses.Remove(response)
                Next
            End If
        End Sub

        ''' <summary>The question's responses as the survey gives them.</summary>
        Public Sub LoadFromQuestion(ByVal question As IQuestion, ByVal selectedOnly As Boolean) Implements IResponseCollection.LoadFromQuestion
            Dim q As Question = TryCast(question, Question)
            ' Other IQuestion implementations load nothing.
            If q Is Nothing Then Return
            ' Appends without clearing, so loading twice doubles the responses.
            For Each r As IResponse In q.DataResponses()
                Add(r)
            Next
            SharingProperties.QuestionShortcut = question.Shortcut
        End Sub
    End Class

    <Serializable> Friend Class QuestionCollection
        Inherits KeyedList(Of IQuestion)
        Implements IQuestionCollection

        Friend Sub New(ByVal data As SurveyDataFile)
            ' Nothing data, as GetCollection passes, gives an empty collection.
            If data IsNot Nothing Then Items.AddRange(data.Questions.Select(Function(q) CType(New Question(q), IQuestion)))
        End Sub

        Protected Overrides Function KeyOf(ByVal item As IQuestion) As String
            Return item.UniqueIdentifier
        End Function

        Public ReadOnly Property Count As Integer Implements IQuestionCollection.Count
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As IQuestion Implements IQuestionCollection.Item
            Get
                Return Items(index)
            End Get
        End Property

        Public Function GetFromUniqueIdentifier(ByVal key As String) As IQuestion Implements IQuestionCollection.GetFromUniqueIdentifier
            Return Find(key)
        End Function

        Public Sub Update(ByVal question As IQuestion) Implements IQuestionCollection.Update
            ' Replaces in place by identifier, or appends.
            Replace(question)
        End Sub

        Public Sub Add(ByVal question As IQuestion) Implements IQuestionCollection.Add
            ' No identifier check, unlike Update.
            Items.Add(question)
        End Sub

        Public Sub Insert(ByVal before As IQuestion, ByVal items As IQuestionCollection) Implements IQuestionCollection.Insert
            MoveBefore(before, items)
        End Sub

        Public Sub Remove(ByVal items As IQuestionCollection) Implements IQuestionCollection.Remove
            For Each q As IQuestion In items
                Remove(q)
            Next
        End Sub

        Public Sub Remove(ByVal question As IQuestion) Implements IQuestionCollection.Remove
            ' Removes every question sharing the identifier, including copies made by Clone that
            ' kept it.
            Items.RemoveAll(Function(i) KeyOf(i) = KeyOf(question))
        End Sub

        Public Sub Clear() Implements IQuestionCollection.Clear
            Items.Clear()
        End Sub
    End Class

    Partial Public Class QuestionFactory
        Public Shared Function GetCollection() As IQuestionCollection
            Return New QuestionCollection(Nothing)
        End Function

        Public Shared Function GetQuestion() As IQuestion
            ' A blank question, filled from the open survey by Refresh once Key or Id is set.
            Return New Question()
        End Function

        Public Shared Function GetResponse() As IResponse
            ' UniqueIdentifier is "" until EntryCode is set.
            Return New Response("", "")
        End Function

        Public Shared Function GetResponseCollection() As IResponseCollection
            Return New ResponseCollection()
        End Function

        ''' <summary>The question of the open survey, Nothing when none.</summary>
        Public Shared Function GetQuestionByShortcut(ByVal shortcut As String) As IQuestion
            Dim survey As ISurvey = SyvonixCommon.AppContext.GetSurvey()
            ' Exact comparison, first match; also Nothing when no question has the shortcut.
            Return If(survey Is Nothing, Nothing, survey.Questions.FirstOrDefault(Function(q) q.Shortcut = shortcut))
        End Function
    End Class

End Namespace
