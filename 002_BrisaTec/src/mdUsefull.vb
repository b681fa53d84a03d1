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
    ''' <summary>The file name of path, without its extension unless withoutExtension is False.</summary>
    Public Function GetFileName(ByVal path As String, Optional ByVal withoutExtension As Boolean = True) As String
        Return If(withoutExtension, IO.Path.GetFileNameWithoutExtension(path.Replace("\", "/")), IO.Path.GetFileName(path.Replace("\", "/")))
    End Function

    Public Function FormatNumberToString(ByVal number As Integer, ByVal width As Integer) As String
        Return number.ToString().PadLeft(width, "0"c)
    End Function

    Public Function DecryptValue(ByVal value As String) As String
        Return New SyvonixSecurity.Cryptography.CryptographyEngine(SyvonixSecurity.Cryptography.CryptographyEngine.AlgorithmType.Rijndael).Decrypt(value, ENCRYPTION_KEY_HASH)
    End Function

    ''' <summary>Records an event of the signed-in user in the report database.</summary>
    Public Sub TraceInReport(ByVal type As csReportEvent.eEventType, Optional ByVal surveyId As Integer = 0, Optional ByVal itemId1 As Integer = 0, Optional ByVal itemId2 As Integer = 0, Optional ByVal itemId3 As Integer = 0)
        Dim user As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser()
        Dim ev As New csReportEvent With {.Type = type, .SurveyId = surveyId, .IPAddress = SyvonixCommon.AppContext.GetIPAddress()}
        If user IsNot Nothing Then ev.UserId = user.Id : ev.GroupId = user.GroupId
        ev(0) = itemId1 : ev(1) = itemId2 : ev(2) = itemId3
        ev.Save()
    End Sub

    ''' <summary>One node of a client XML list; caption and attributes go in as given.</summary>
    Public Function GetXmlNodeListAsString(ByVal id As String, ByVal caption As String, ByVal type As String, ByVal otherAttributes As String) As String
        Return "<i id=""" & id & """ c=""" & caption & """ t=""" & type & """ " & otherAttributes & "/>"
    End Function

    Public Function SaveUploadedFile(ByVal path As String, ByVal content As Byte()) As csError
        Try
            IO.File.WriteAllBytes(path, content)
            Return New csError()
        Catch ex As Exception
            Return New csError(ex, "mdUsefull.SaveUploadedFile", "", "", csError.eCustomError.eSystem_CANNOT_SAVE_UPLOADED_FILE)
        End Try
    End Function

End Module
