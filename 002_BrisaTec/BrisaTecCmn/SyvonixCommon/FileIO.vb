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
    End Class

End Namespace
