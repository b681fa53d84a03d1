Namespace SyvonixExchange

    ''' <summary>
    ''' One language's subject, body and attachments; attachments are file paths separated by
    ''' semicolons.
    ''' </summary>
    Public Interface IMailTemplateTranslation
        ReadOnly Property LanguageId As Integer
        Property Subject As String
        Property Body As String
        Property Attachments As String
    End Interface

End Namespace
