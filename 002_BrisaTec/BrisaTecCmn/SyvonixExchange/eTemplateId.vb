Namespace SyvonixExchange

    ''' <summary>
    ''' Numbered from 1 explicitly, so no template id is 0.
    ''' </summary>
    Public Enum eTemplateId
        EmailPasswordReset = 1
        EmailNewUserAccount = 2
    End Enum

End Namespace
