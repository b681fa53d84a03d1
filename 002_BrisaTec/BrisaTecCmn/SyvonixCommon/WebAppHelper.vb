Imports System.Web

Namespace SyvonixCommon

    ''' <summary>What the pages' markup asks of the site: the anti-forgery field of its forms.</summary>
    Public Class WebAppHelper

        Public Const CSRF_NAME As String = "__AntiCsrfToken"
        Private Shared ReadOnly _instance As New WebAppHelper()

        Public Shared Function GetInstance() As WebAppHelper
            Return _instance
        End Function

        ''' <summary>The hidden input that carries the session's anti-forgery token in a posted form.</summary>
        Public Function GetCsrfInput() As String
            Dim cookie As HttpCookie = HttpContext.Current.Request.Cookies(CSRF_NAME)
            Dim token As String = If(cookie Is Nothing, "", cookie.Value)
            Return "<input type=""hidden"" name=""" & CSRF_NAME & """ value=""" & HttpUtility.HtmlAttributeEncode(token) & """ />"
        End Function

    End Class

End Namespace
