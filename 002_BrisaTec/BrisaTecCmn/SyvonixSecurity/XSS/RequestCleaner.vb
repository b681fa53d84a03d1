Imports System.Text.RegularExpressions

Namespace SyvonixSecurity.XSS

    Public Class RequestCleaner

        ''' <summary>The text without its HTML tags.</summary>
        Public Shared Function Clean(ByVal value As String) As String
            Return Regex.Replace(value & "", "<[^>]*>", "")
        End Function

    End Class

End Namespace
