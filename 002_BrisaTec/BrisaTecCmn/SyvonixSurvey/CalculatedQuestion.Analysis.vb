Imports SyvonixCommon

Namespace SyvonixSurvey

    ''' <summary>
    ''' Values and Fill compare these numbers with the integer Type property.
    ''' </summary>
    Public Enum eCalculatedQuestionType
        Numeric = 0
        Multiple = 1
    End Enum

    Public Interface IResponseOfCalculatedQuestion
        Property Caption As String
        Property Script As String
    End Interface

    Public Interface IResponseOfCalculatedQuestionCollection
        Inherits IEnumerable(Of IResponseOfCalculatedQuestion)
        ReadOnly Property Count As Integer
        Sub Clear()
        Sub Add(ByVal response As IResponseOfCalculatedQuestion)
    End Interface

    Partial Public Interface ICalculatedQuestion
        Inherits IExceptionnable
        Property Type As Integer
        Property ApplyTo As Integer
        Property LevelId As Integer
        ReadOnly Property CreatedBy As Integer
        ReadOnly Property Responses As IResponseOfCalculatedQuestionCollection
    End Interface

    ''' <summary>
    ''' Serializable, so a calculated question can be serialized together with its responses.
    ''' </summary>
    <Serializable> Friend Class ResponseOfCalculatedQuestion
        Implements IResponseOfCalculatedQuestion
        Public Property Caption As String Implements IResponseOfCalculatedQuestion.Caption
        Public Property Script As String Implements IResponseOfCalculatedQuestion.Script
    End Class

    <Serializable> Friend Class ResponseOfCalculatedQuestionCollection
        Inherits List(Of IResponseOfCalculatedQuestion)
        Implements IResponseOfCalculatedQuestionCollection
        ''' <summary>
        ''' These private members route the interface's Count, Clear and Add onto the List members
        ''' of the same names.
        ''' </summary>
        Private ReadOnly Property CountOf As Integer Implements IResponseOfCalculatedQuestionCollection.Count
            Get
                Return Count
            End Get
        End Property
        Private Sub ClearAll() Implements IResponseOfCalculatedQuestionCollection.Clear
            Clear()
        End Sub
        Private Sub AddOne(ByVal response As IResponseOfCalculatedQuestion) Implements IResponseOfCalculatedQuestionCollection.Add
            Add(response)
        End Sub
    End Class

    ''' <summary>A numeric question keeps its expression in Script, a multiple one its responses as &lt;r&gt;&lt;m c="caption" s="script"/&gt;...&lt;/r&gt;.</summary>
    Partial Friend Class CalculatedQuestion
        Public Property Type As Integer Implements ICalculatedQuestion.Type
        Public Property ApplyTo As Integer Implements ICalculatedQuestion.ApplyTo
        Public Property LevelId As Integer Implements ICalculatedQuestion.LevelId
        ''' <summary>
        ''' The reference is fixed but its contents change. It is only saved for a Multiple
        ''' question.
        ''' </summary>
        Public ReadOnly Property Responses As IResponseOfCalculatedQuestionCollection = New ResponseOfCalculatedQuestionCollection() Implements ICalculatedQuestion.Responses

        Public ReadOnly Property CreatedBy As Integer Implements ICalculatedQuestion.CreatedBy
            Get
                Return UserId
            End Get
        End Property

        ''' <summary>
        ''' Values builds the column values to save. For Multiple, it rewrites Script from
        ''' Responses, overwriting what Script held. For example, two responses give &lt;r&gt;&lt;m
        ''' c=".." s=".."/&gt;&lt;m c=".." s=".."/&gt;&lt;/r&gt;. SetAttribute escapes characters
        ''' such as &lt; inside a script.
        ''' </summary>
        Protected Overrides Function Values() As Dictionary(Of String, Object)
            If Type = eCalculatedQuestionType.Multiple Then
                Dim doc As New Xml.XmlDocument()
                doc.AppendChild(doc.CreateElement("r"))
                For Each r As IResponseOfCalculatedQuestion In Responses
                    Dim m As Xml.XmlElement = doc.CreateElement("m")
                    m.SetAttribute("c", r.Caption)
                    m.SetAttribute("s", r.Script)
                    doc.DocumentElement.AppendChild(m)
                Next
                Script = doc.OuterXml
            End If
            ' The creator is recorded on first save only.
            If Id = 0 Then UserId = AppContext.GetUserId()
            ' The base class supplies the common columns, and this question's three columns are
            ' added on top.
            Dim v As Dictionary(Of String, Object) = MyBase.Values()
            v("Type") = Type
            v("ApplyTo") = ApplyTo
            v("LevelId") = LevelId
            Return v
        End Function

        Friend Overrides Sub Fill(ByVal row As DataRow)
            MyBase.Fill(row)
            Type = ToInt(row("Type"))
            ApplyTo = ToInt(row("ApplyTo"))
            LevelId = ToInt(row("LevelId"))
            ' Only a Multiple question whose Script starts with "<" is parsed; otherwise Responses
            ' stays as it was. Fill adds to Responses without clearing it first.
            If Type <> eCalculatedQuestionType.Multiple OrElse Not Script.StartsWith("<") Then Return
            Dim doc As New Xml.XmlDocument()
            ' Malformed XML makes LoadXml throw out of Fill.
            doc.LoadXml(Script)
            ' Every child is cast to XmlElement, which matches the layout Values writes.
            For Each m As Xml.XmlElement In doc.DocumentElement.ChildNodes
                Responses.Add(New ResponseOfCalculatedQuestion With {.Caption = m.GetAttribute("c"), .Script = m.GetAttribute("s")})
            Next
        End Sub
    End Class

    ''' <summary>A saved calculated question in a question tree (the variables panel, then rows or columns): it has no
    ''' responses of the survey, its own stay in Responses and are read by the cross-tab.</summary>
    Partial Friend Class CalculatedQuestion
        Implements IQuestion
        ''' <summary>
        ''' Stays Nothing until SetUniqueIdentifier sets it.
        ''' </summary>
        Private _uid As String

        Private Property QuestionId As Integer Implements IQuestion.Id
            Get
                Return Id
            End Get
            Set(ByVal value As Integer)
                ' The setter writes the base field directly.
                _id = value
            End Set
        End Property

        Public ReadOnly Property UniqueIdentifier As String Implements IQuestion.UniqueIdentifier
            Get
                ' Until an identifier is set, the id decides it: Id 12 gives "V12".
                Return If(_uid, "V" & Id)
            End Get
        End Property

        Public Sub SetUniqueIdentifier(ByVal id As String) Implements IQuestion.SetUniqueIdentifier
            _uid = id
        End Sub

        Private ReadOnly Property Shortcut As String = "" Implements IQuestion.Shortcut
        Private Property QuestionKey As String = "" Implements IQuestion.Key

        Private ReadOnly Property Caption As String Implements IQuestion.Caption
            Get
                Return Name
            End Get
        End Property

        Public Property ShortCaption As String Implements IQuestion.ShortCaption
            Get
                ' ShortCaption falls back to Name until set. Setting Nothing brings the fallback
                ' back.
                Return If(_shortCaption, Name)
            End Get
            Set(ByVal value As String)
                _shortCaption = value
            End Set
        End Property
        Private _shortCaption As String

        Private ReadOnly Property QuestionType As eQuestionType Implements IQuestion.Type
            Get
                ' Every type other than Multiple is shown to the tree as Numeric.
                Return If(Type = eCalculatedQuestionType.Multiple, eQuestionType.Multiple, eQuestionType.Numeric)
            End Get
        End Property

        Private ReadOnly Property IsClosed As Boolean Implements IQuestion.IsClosed
            Get
                Return Type = eCalculatedQuestionType.Multiple
            End Get
        End Property

        ''' <summary>
        ''' TreeResponses starts as an empty ResponseCollection, separate from Responses. The
        ''' cross-tab reads Responses.
        ''' </summary>
        Private Property TreeResponses As IResponseCollection = New ResponseCollection() Implements IQuestion.Responses

        ''' <summary>
        ''' There is nothing to reload, so Refresh is empty.
        ''' </summary>
        Private Sub Refresh() Implements IQuestion.Refresh
        End Sub

        Public Function Clone() As IQuestion Implements IQuestion.Clone
            ' MemberwiseClone is shallow, so the clone shares Responses and TreeResponses with the
            ' original. Only _uid and the scalar fields can then differ.
            Return CType(MemberwiseClone(), IQuestion)
        End Function
    End Class

    Partial Public Class CalculatedQuestionFactory
        Public Shared Function GetCalculatedQuestion() As ICalculatedQuestion
            ' A new question has Id 0, so its first save records the current user as creator.
            Return New CalculatedQuestion()
        End Function

        Public Shared Function GetResponse(ByVal caption As String, ByVal script As String) As IResponseOfCalculatedQuestion
            Return New ResponseOfCalculatedQuestion With {.Caption = caption, .Script = script}
        End Function

        Public Shared Function GetResponseCollection() As IResponseOfCalculatedQuestionCollection
            Return New ResponseOfCalculatedQuestionCollection()
        End Function
    End Class

End Namespace
