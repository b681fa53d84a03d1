Namespace SyvonixCommon

    Public Class FileIO
        ''' <summary>Saves the posted file to path; False when none was posted or it cannot be written.</summary>
        Public Shared Function SaveUploadedFile(ByVal input As System.Web.UI.HtmlControls.HtmlInputFile, ByVal path As String) As Boolean
            If input Is Nothing OrElse input.PostedFile Is Nothing OrElse input.PostedFile.ContentLength = 0 Then Return False
            Try
                input.PostedFile.SaveAs(path)
                Return True
            Catch
                Return False
            End Try
        End Function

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
