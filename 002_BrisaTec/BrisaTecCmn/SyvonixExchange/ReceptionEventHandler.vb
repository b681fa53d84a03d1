' Defines the callback type for a message received over a socket connection.
Imports SyvonixCommon

Namespace SyvonixExchange

    ''' <summary>
    ''' Receives the connection, the message text and its parameters.
    ''' </summary>
    Public Delegate Sub ReceptionEventHandler(ByVal socket As SocketObject, ByVal message As String, ByVal parameters As HashList)

End Namespace
