Namespace SyvonixExchange

    ''' <summary>
    ''' Identity of a call-centre server, as CCAServerFactory would list it.
    ''' </summary>
    Public Interface ICCAServer
        ReadOnly Property Id As Integer
        ReadOnly Property Name As String
    End Interface

End Namespace
