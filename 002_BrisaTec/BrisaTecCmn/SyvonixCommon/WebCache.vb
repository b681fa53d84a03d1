Namespace SyvonixCommon

    ''' <summary>Objects that the pages of one signed-in session hand on to each other, by key.</summary>
    Public Class WebCache
        ''' <summary>
        ''' One dictionary for the process; keys carry the session id, so session s1 and key list
        ''' give "s1|list", and sessions never see each other's values. Entries stay until
        ''' RemoveValue.
        ''' </summary>
        Private Shared ReadOnly _values As New Dictionary(Of String, Object)

        Public Shared Function GetValue(ByVal key As String) As Object
            Dim value As Object = Nothing
            ' Concurrent requests share the dictionary, which is not thread-safe, so every access
            ' takes this lock.
            SyncLock _values
                _values.TryGetValue(AppContext.GetSessionId() & "|" & key, value)
            End SyncLock
            Return value
        End Function

        Public Shared Sub SetValue(ByVal key As String, ByVal value As Object)
            SyncLock _values
                _values(AppContext.GetSessionId() & "|" & key) = value
            End SyncLock
        End Sub

        Public Shared Sub RemoveValue(ByVal key As String)
            SyncLock _values
                _values.Remove(AppContext.GetSessionId() & "|" & key)
            End SyncLock
        End Sub
    End Class

End Namespace
