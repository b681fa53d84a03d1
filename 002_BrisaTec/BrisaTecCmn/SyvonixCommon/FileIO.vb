Namespace SyvonixCommon

    Public Class FileIO
        ''' <summary>Deletes the folder and its content; nothing when it is missing.</summary>
        Public Shared Sub DeleteDirectory(ByVal path As String)
            If IO.Directory.Exists(path) Then IO.Directory.Delete(path, True)
        End Sub

        ''' <summary>The name without the characters that file names cannot hold.</summary>
        Public Shared Function CleanFileName(ByVal name As String) As String
            Return String.Concat(name.Where(Function(c) Not IO.Path.GetInvalidFileNameChars().Contains(c) AndAlso c <> "\"c))
        End Function
    End Class

End Namespace
