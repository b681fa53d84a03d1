Namespace SyvonixCommon

    Partial Public Class WebCache
        Public Shared Sub RemoveValue(ByVal key As String)
            SyncLock _values
                _values.Remove(AppContext.GetSessionId() & "|" & key)
            End SyncLock
        End Sub
    End Class

End Namespace
