Namespace SyvonixExchange

    ''' <summary>
    ''' Send returns False on failure, and LastException then holds the cause.
    ''' </summary>
    Public Interface IMailSender
        Function Send(ByVal template As IMailTemplate, ByVal user As SyvonixUsers.User) As Boolean
        ReadOnly Property LastException As Exception
    End Interface

End Namespace
