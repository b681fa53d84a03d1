Namespace SyvonixExchange

    ''' <summary>A mail template of AV_Emails.</summary>
    Public Interface IMailTemplate
        ReadOnly Property Id As Integer
        ReadOnly Property Name As String
    End Interface

End Namespace
