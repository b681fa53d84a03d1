Namespace SyvonixCommon

    Partial Public Class AppSettings

        ''' <summary>Sets a value that no eKey names (e.g. the port of a remote service); Save stores it.</summary>
        Public Sub SetValue(ByVal name As String, ByVal value As String)
            _values(name) = value
        End Sub

    End Class

End Namespace
