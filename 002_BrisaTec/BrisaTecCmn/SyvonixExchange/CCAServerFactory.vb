Namespace SyvonixExchange

    ''' <summary>Call-centre servers: none is known here.</summary>
    Public Class CCAServerFactory
        Public Shared Function GetCollection() As IEnumerable(Of ICCAServer)
            Return New List(Of ICCAServer)
        End Function
    End Class

End Namespace
