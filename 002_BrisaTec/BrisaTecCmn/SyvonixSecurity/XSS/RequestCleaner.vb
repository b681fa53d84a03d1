Imports System.Text.RegularExpressions

Namespace SyvonixSecurity.XSS

    ''' <summary>Takes markup, script addresses and event attributes out of text that a user sent.</summary>
    Public Class RequestCleaner

        Public Shared Function Clean(ByVal text As String) As String
            If text Is Nothing Then Return Nothing
            Return Regex.Replace(text, "<[^>]*>?|javascript\s*:|vbscript\s*:|\bon[a-z]+\s*=", "", RegexOptions.IgnoreCase)
        End Function

    End Class

End Namespace
