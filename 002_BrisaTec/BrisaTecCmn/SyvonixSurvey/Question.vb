Imports SyvonixSurvey.Data

Namespace SyvonixSurvey

    ''' <summary>A question of the data file ("Q&lt;id&gt;"); its responses are "Q&lt;id&gt;R&lt;value&gt;".</summary>
    Friend Class Question
        Implements IQuestion

        Private ReadOnly _item As DataItem
        Private _responses As ResponseCollection

        Friend Sub New(ByVal item As DataItem)
            _item = item
        End Sub

        Public ReadOnly Property Id As Integer Implements IQuestion.Id
            Get
                Return _item.Id
            End Get
        End Property

        Public ReadOnly Property UniqueIdentifier As String Implements IQuestion.UniqueIdentifier
            Get
                Return "Q" & _item.Id
            End Get
        End Property

        ''' <summary>The key that packages keep for the question: its id.</summary>
        Public ReadOnly Property Key As String Implements IQuestion.Key
            Get
                Return CStr(_item.Id)
            End Get
        End Property

        Public ReadOnly Property Shortcut As String Implements IQuestion.Shortcut
            Get
                Return _item.Shortcut
            End Get
        End Property

        Public ReadOnly Property Caption As String Implements IQuestion.Caption
            Get
                Return _item.Name
            End Get
        End Property

        ''' <summary>single, multiple, numeric or open.</summary>
        Public ReadOnly Property Type As String Implements IQuestion.Type
            Get
                Return _item.Type
            End Get
        End Property

        Public ReadOnly Property Responses As IResponseCollection Implements IQuestion.Responses
            Get
                Refresh()
                Return _responses
            End Get
        End Property

        ''' <summary>Builds the responses when not built yet.</summary>
        Public Sub Refresh() Implements IQuestion.Refresh
            If _responses Is Nothing Then _responses = New ResponseCollection(_item.Responses.Select(Function(r) New Response(UniqueIdentifier & "R" & r.Id) With {.Caption = r.Name, .Value = CStr(r.Id)}))
        End Sub
    End Class

    Friend Class Response
        Implements IResponse

        Friend Sub New(ByVal key As String)
            UniqueIdentifier = key
        End Sub

        Public ReadOnly Property UniqueIdentifier As String Implements IResponse.UniqueIdentifier
        Public Property Caption As String = "" Implements IResponse.Caption
        Public Property Value As String = "" Implements IResponse.Value

        Public ReadOnly Property EntryCode As String Implements IResponse.EntryCode
            Get
                Return Value
            End Get
        End Property
        Public ReadOnly Property Settings As New ResponseSettings() Implements IResponse.Settings
        Public Property Properties As New ItemProperties() Implements IResponse.Properties
        Public ReadOnly Property Formatting As New ResponseFormatting() Implements IResponse.Formatting
    End Class

    ''' <summary>Items found and replaced by their unique identifier.</summary>
    Friend Class KeyedList(Of T)
        Inherits List(Of T)

        Private ReadOnly _key As Func(Of T, String)

        Friend Sub New(ByVal items As IEnumerable(Of T), ByVal key As Func(Of T, String))
            MyBase.New(items)
            _key = key
        End Sub

        Public Function Find(ByVal key As String) As T
            Return Me.FirstOrDefault(Function(i) _key(i) = key)
        End Function

        Public Sub Replace(ByVal item As T)
            Dim index As Integer = FindIndex(Function(i) _key(i) = _key(item))
            If index >= 0 Then Me(index) = item Else Add(item)
        End Sub
    End Class

    Friend Class ResponseCollection
        Inherits KeyedList(Of IResponse)
        Implements IResponseCollection

        Friend Sub New(ByVal items As IEnumerable(Of IResponse))
            MyBase.New(items, Function(r) r.UniqueIdentifier)
        End Sub

        Public Function GetFromUniqueIdentifier(ByVal key As String) As IResponse Implements IResponseCollection.GetFromUniqueIdentifier
            Return Find(key)
        End Function

        Public Function GetResponsesToList() As IList(Of IResponse) Implements IResponseCollection.GetResponsesToList
            Return Me
        End Function

        Public Sub Update(ByVal response As IResponse) Implements IResponseCollection.Update
            Replace(response)
        End Sub
    End Class

    Friend Class QuestionCollection
        Inherits KeyedList(Of IQuestion)
        Implements IQuestionCollection

        Friend Sub New(ByVal data As SurveyDataFile)
            MyBase.New(If(data Is Nothing, New List(Of IQuestion), data.Questions.Select(Function(q) CType(New Question(q), IQuestion))), Function(q) q.UniqueIdentifier)
        End Sub

        Public Function GetFromUniqueIdentifier(ByVal key As String) As IQuestion Implements IQuestionCollection.GetFromUniqueIdentifier
            Return Find(key)
        End Function

        Public Sub Update(ByVal question As IQuestion) Implements IQuestionCollection.Update
            Replace(question)
        End Sub
    End Class

End Namespace
