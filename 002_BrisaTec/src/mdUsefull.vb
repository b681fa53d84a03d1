Imports System.Globalization

''' <summary>Helpers shared by the site's pages.</summary>
Public Module mdUsefull

    Public Function isFileExists(ByVal path As String) As Boolean
        Return Not String.IsNullOrEmpty(path) AndAlso IO.File.Exists(path)
    End Function

    Public Function HtmlEncode(ByVal text As String) As String
        Return HttpUtility.HtmlEncode(text & "")
    End Function

    ''' <summary>True for True, a non-zero number, "true" and "-1"; False for anything else.</summary>
    Public Function GetBoolean(ByVal value As Object) As Boolean
        Try
            Return SyvonixCommon.Converter.ToBoolean(value)
        Catch ex As FormatException
            Return False
        End Try
    End Function

    ''' <summary>A date given as an OLE Automation number or as dd/MM/yyyy text, written in format; "" when it is no date.</summary>
    Public Function TransformDateToString(ByVal value As Object, ByVal format As String) As String
        Dim text As String = (value & "").Trim()
        Dim oaDate As Double, result As Date
        If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, oaDate) Then Return Date.FromOADate(oaDate).ToString(format)
        If Date.TryParseExact(text, New String() {"dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then Return result.ToString(format)
        Return ""
    End Function

    ''' <summary>Records an event of the audit report for the current user.</summary>
    Public Sub TraceInReport(ByVal type As csReportEvent.eEventType, Optional ByVal surveyId As Integer = 0, Optional ByVal itemId1 As Integer = 0, Optional ByVal itemId2 As Integer = 0, Optional ByVal itemId3 As Integer = 0)
        Dim report As New csReportEvent()
        Dim user As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser()
        report.Type = type
        report.SurveyId = surveyId
        report(0) = itemId1
        report(1) = itemId2
        report(2) = itemId3
        report.IPAddress = SyvonixCommon.AppContext.GetIPAddress()
        If user IsNot Nothing Then
            report.UserId = user.Id
            report.GroupId = user.GroupId
        End If
        report.Save()
    End Sub

    ''' <summary>One node of a client XML list: &lt;i id c t extra/&gt; (caption encoded here).</summary>
    Public Function GetXmlNodeListAsString(ByVal id As String, ByVal caption As String, ByVal type As String, ByVal otherAttributes As String) As String
        Return "<i id=""" & HttpUtility.HtmlAttributeEncode(id) & """ c=""" & HttpUtility.HtmlAttributeEncode(caption) & """ t=""" & type & """ " & otherAttributes & "/>"
    End Function

    Public Function GetFileName(ByVal path As String) As String
        Return IO.Path.GetFileName(path.Replace("\", "/"))
    End Function

    Public Function GetFileExtension(ByVal path As String) As String
        Return IO.Path.GetExtension(path.Replace("\", "/"))
    End Function

    ''' <summary>Deletes a file when it exists; errors are raised only when asked.</summary>
    Public Sub DeleteFile(ByVal path As String, ByVal throwErrors As Boolean)
        Try
            If IO.File.Exists(path) Then IO.File.Delete(path)
        Catch When Not throwErrors
        End Try
    End Sub

End Module
