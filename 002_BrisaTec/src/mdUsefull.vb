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

    Public Function GetUserCount() As Integer
        Return New SyvonixUsers.UserCollection().Count
    End Function
    ''' <summary>Whether password is the signed-in user's.</summary>
    Public Function IsValidPassword(ByVal password As String) As Boolean
        Dim user As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser()
        Return user IsNot Nothing AndAlso user.CheckPassword(password & "")
    End Function

    ''' <summary>Writes the server tree into &lt;Temp&gt;srvList\Servers.xml: roots with their mirrors. A root's id is
    ''' "a&lt;id&gt;" (the root and all its mirrors) unless plainIds. Gives the number of servers.</summary>
    Public Function WriteXmlsOfServers(ByVal plainIds As Boolean) As Integer
        Dim servers As List(Of SyvonixExchange.IServer) = SyvonixExchange.ServerFactory.GetServerCollection()
        Dim doc As New Xml.XmlDocument()
        doc.AppendChild(doc.CreateElement("Servers"))
        For Each root As SyvonixExchange.IServer In servers.Where(Function(s) s.ServerReferenceId = 0)
            Dim node As Xml.XmlElement = AddServerNode(doc.DocumentElement, If(plainIds, "", "a") & root.Id, root.Name)
            For Each mirror As SyvonixExchange.IServer In servers.Where(Function(s) s.ServerReferenceId = root.Id)
                AddServerNode(node, mirror.Id.ToString(), mirror.Name)
            Next
        Next
        Dim folder As String = SyvonixCommon.AppContext.GetTempDirectory() & "srvList\"
        CreateFolder(folder)
        doc.Save(folder & "Servers.xml")
        Return servers.Count
    End Function

    Private Function AddServerNode(ByVal parent As Xml.XmlElement, ByVal id As String, ByVal name As String) As Xml.XmlElement
        Dim node As Xml.XmlElement = parent.OwnerDocument.CreateElement("Server")
        node.SetAttribute("Id", id)
        node.SetAttribute("Name", name)
        Return CType(parent.AppendChild(node), Xml.XmlElement)
    End Function

    Public Sub CreateFolder(ByVal path As String)
        IO.Directory.CreateDirectory(path)
    End Sub

    ''' <summary>Deletes the file; when silent, a failure is ignored.</summary>
    Public Sub DeleteFile(ByVal path As String, ByVal silent As Boolean)
        Try
            IO.File.Delete(path)
        Catch ex As Exception When silent
        End Try
    End Sub
    ''' <summary>The extension without its dot ("txt").</summary>
    Public Function GetFileExtension(ByVal path As String) As String
        Return IO.Path.GetExtension(path.Replace("\", "/")).TrimStart("."c)
    End Function

    ''' <summary>Text made fit for an XML attribute value, and back.</summary>
    Public Function HtmlEncodeToXml(ByVal text As String) As String
        Return Security.SecurityElement.Escape(text & "")
    End Function

    Public Function HtmlDecodeFromXml(ByVal text As String) As String
        Return (text & "").Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", """").Replace("&apos;", "'").Replace("&amp;", "&")
    End Function

    ''' <summary>Whether text is a whole number ("12", "-3").</summary>
    Public Function isNumber(ByVal text As String) As Boolean
        Dim n As Long
        Return Long.TryParse((text & "").Trim(), n)
    End Function

End Module
