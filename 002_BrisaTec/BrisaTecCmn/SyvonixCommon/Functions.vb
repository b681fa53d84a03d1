Namespace SyvonixCommon

    Public Class Functions
        Public Shared Function RemoveHTML(ByVal text As String) As String
            ' Tags are stripped before entities are decoded, so an encoded "&lt;b&gt;" ends as the
            ' literal text "<b>"; Nothing gives "".
            Return Web.HttpUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(text & "", "<[^>]*>", ""))
        End Function
    End Class

End Namespace

Namespace SyvonixCommon.XMLTools
End Namespace
