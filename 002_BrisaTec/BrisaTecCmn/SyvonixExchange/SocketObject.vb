Imports System.Net.Sockets

Namespace SyvonixExchange

    ''' <summary>The connection a remote command came through.</summary>
    Public Class SocketObject
        Public ReadOnly Client As TcpClient

        Public Sub New(ByVal client As TcpClient)
            Me.Client = client
        End Sub
    End Class

End Namespace
