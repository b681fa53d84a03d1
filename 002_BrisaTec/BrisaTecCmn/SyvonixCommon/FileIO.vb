Namespace SyvonixCommon

    Public Class FileIO
        ''' <summary>Deletes the folder and its content; nothing when it is missing.</summary>
        Public Shared Sub DeleteDirectory(ByVal path As String)
            If IO.Directory.Exists(path) Then IO.Directory.Delete(path, True)
        End Sub
    End Class

End Namespace
