Namespace SyvonixExchange

    Public Interface IMailTemplate
        ReadOnly Property Id As Integer
        ReadOnly Property Name As String
        ReadOnly Property Description As String
        ReadOnly Property Translations As IMailTemplateTranslationCollection
        Function Delete() As Boolean
    End Interface

End Namespace
