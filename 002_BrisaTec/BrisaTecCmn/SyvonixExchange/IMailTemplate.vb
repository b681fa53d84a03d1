Namespace SyvonixExchange

    ''' <summary>
    ''' A stored e-mail template; Id stays 0 until a new one is saved, and Translations holds its
    ''' texts per language.
    ''' </summary>
    Public Interface IMailTemplate
        ReadOnly Property Id As Integer
        Property Name As String
        Property Description As String
        ReadOnly Property Translations As IMailTemplateTranslationCollection
        Function Delete() As Boolean
        Function Save() As Boolean
    End Interface

End Namespace
