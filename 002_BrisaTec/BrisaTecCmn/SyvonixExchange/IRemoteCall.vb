Imports SyvonixCommon

Namespace SyvonixExchange

    ''' <summary>
    ''' Overloads without a server use the port from the setting Port_&lt;service&gt;. Call returns
    ''' without reading a reply; CallAndWaitResponse returns the reply, or "" when none comes.
    ''' </summary>
    Public Interface IRemoteCall
        Sub [Call](ByVal method As String)
        Sub [Call](ByVal method As String, ByVal parameters As HashList)
        Sub [Call](ByVal server As IServer, ByVal method As String)
        Function CallAndWaitResponse(ByVal server As IServer, ByVal method As String) As String
        Function CallAndWaitResponse(ByVal method As String, ByVal parameters As HashList) As String
        Function CallAndWaitResponse(ByVal server As IServer, ByVal method As String, ByVal parameters As HashList) As String
    End Interface

End Namespace
