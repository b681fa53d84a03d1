Namespace SyvonixExchange

    ''' <summary>Ids of the mail templates that the code sends.</summary>
    Public Enum eTemplateId
        EmailPasswordReset = 1
        EmailNewUserAccount = 2
    End Enum

End Namespace
