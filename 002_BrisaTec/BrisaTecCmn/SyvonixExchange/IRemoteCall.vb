Imports SyvonixCommon

Namespace SyvonixExchange

    Public Interface IRemoteCall
        Sub [Call](ByVal method As String)
        Sub [Call](ByVal method As String, ByVal parameters As HashList)
    End Interface

End Namespace
