Namespace SyvonixExchange

    ''' <summary>
    ''' Enumerable templates, as GetMailTemplateCollection returns them, ordered by name.
    ''' </summary>
    Public Interface IMailTemplateCollection
        Inherits IEnumerable(Of IMailTemplate)
    End Interface

End Namespace
