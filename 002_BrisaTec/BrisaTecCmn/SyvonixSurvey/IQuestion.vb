Namespace SyvonixSurvey

    Public Interface IQuestion
        ReadOnly Property Id As Integer
        ReadOnly Property UniqueIdentifier As String
        ReadOnly Property Key As String
        ReadOnly Property Shortcut As String
        ReadOnly Property Caption As String
        ReadOnly Property Type As String
        ReadOnly Property Responses As IResponseCollection
        Sub Refresh()
    End Interface

    Public Interface IQuestionCollection
        Inherits IEnumerable(Of IQuestion)
        Function GetFromUniqueIdentifier(ByVal key As String) As IQuestion
        Sub Update(ByVal question As IQuestion)
    End Interface

    Public Interface IResponse
        ReadOnly Property UniqueIdentifier As String
        ReadOnly Property EntryCode As String
        Property Caption As String
        Property Value As String
        ReadOnly Property Settings As ResponseSettings
        Property Properties As ItemProperties
        ReadOnly Property Formatting As ResponseFormatting
    End Interface

    Public Interface IResponseCollection
        Inherits IEnumerable(Of IResponse)
        Function GetFromUniqueIdentifier(ByVal key As String) As IResponse
        Function GetResponsesToList() As IList(Of IResponse)
        Sub Update(ByVal response As IResponse)
    End Interface

    Public Class ResponseSettings
        Public Property AllowSort As Boolean = True
    End Class

    Public Class ResponseFormatting
        Public Property isBold As Boolean
        Public Property isItalic As Boolean
        Public Property isUnderline As Boolean
        Public Property HexaForeColor As String = "#000000"
        Public Property HexaBackColor As String = "#ffffff"
    End Class

End Namespace
