Namespace SyvonixExchange

    ''' <summary>
    ''' Texts keyed by the language id as a string; Update replaces the text of the same language.
    ''' </summary>
    Public Interface IMailTemplateTranslationCollection
        Function GetFromUniqueIdentifier(ByVal languageId As String) As IMailTemplateTranslation
        Sub Update(ByVal translation As IMailTemplateTranslation)
    End Interface

End Namespace
