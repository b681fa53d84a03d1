Namespace SyvonixSurvey

    Public Interface IQuestion
        ReadOnly Property Id As Integer
        ReadOnly Property UniqueIdentifier As String
        ReadOnly Property Shortcut As String
        ReadOnly Property Caption As String
        ReadOnly Property Type As String
        Property Responses As IResponseCollection
        Sub Refresh()
        Property Key As String
        Property ShortCaption As String
        ReadOnly Property IsClosed As Boolean
        Function Clone() As IQuestion
        Sub SetUniqueIdentifier(ByVal id As String)
    End Interface

    Public Interface IQuestionCollection
        Inherits IEnumerable(Of IQuestion)
        Function GetFromUniqueIdentifier(ByVal key As String) As IQuestion
        Sub Update(ByVal question As IQuestion)
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal index As Integer) As IQuestion
        Sub Add(ByVal question As IQuestion)
        Sub Insert(ByVal before As IQuestion, ByVal items As IQuestionCollection)
        Sub Remove(ByVal items As IQuestionCollection)
        Sub Remove(ByVal question As IQuestion)
        Sub Clear()
    End Interface

    Public Enum eResponseType
        Normal = 0
        Group = 1
        rstCalculatedResponse = 2
    End Enum

    Public Enum eResponseBaseType
        Normal = 0
        Other = 1
        DK = 2
        NA = 3
    End Enum

    Public Interface IResponse
        ReadOnly Property UniqueIdentifier As String
        Property Caption As String
        Property Value As String
        Property Settings As ResponseSettings
        Property Properties As ItemProperties
        Property Formatting As ResponseFormatting
        Property Id As Integer
        Property EntryCode As String
        Property IsSelected As Boolean
        Property Type As eResponseType
        ReadOnly Property BaseType As eResponseBaseType
        Property Script As String
        Property Responses As IResponseCollection
        Property ParentResponse As IResponse
    End Interface

    <Serializable> Public Class SharingProperties
        Public Property QuestionShortcut As String = ""
    End Class

    Public Interface IResponseCollection
        Inherits IEnumerable(Of IResponse)
        Function GetFromUniqueIdentifier(ByVal key As String) As IResponse
        Function GetResponsesToList() As IList(Of IResponse)
        Sub Update(ByVal response As IResponse)
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal index As Integer) As IResponse
        ReadOnly Property SharingProperties As SharingProperties
        Sub Add(ByVal response As IResponse)
        Sub Insert(ByVal before As IResponse, ByVal items As IResponseCollection)
        Sub Insert(ByVal before As IResponse, ByVal item As IResponse)
        Sub Remove(ByVal items As IResponseCollection)
        Sub Remove(ByVal response As IResponse)
        Sub LoadFromQuestion(ByVal question As IQuestion, ByVal selectedOnly As Boolean)
    End Interface

    <Serializable> Public Class ResponseSettings
        Public Property AllowSort As Boolean = True
        Public Function Clone() As ResponseSettings
            Return DirectCast(MemberwiseClone(), ResponseSettings)
        End Function
    End Class

    <Serializable> Public Class ResponseFormatting
        Public Property isBold As Boolean
        Public Property isItalic As Boolean
        Public Property isUnderline As Boolean
        Public Property HexaForeColor As String = "#000000"
        Public Property HexaBackColor As String = "#ffffff"
        Public Function Clone() As ResponseFormatting
            Return DirectCast(MemberwiseClone(), ResponseFormatting)
        End Function
    End Class

End Namespace
