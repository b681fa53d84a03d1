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

    Public Function GetUserCount() As Integer
        Return New SyvonixUsers.UserCollection().Count
    End Function

    ''' <summary>Writes an event of the current user into the report database.</summary>
    Public Sub TraceInReport(ByVal type As csReportEvent.eEventType, Optional ByVal surveyId As Integer = 0, Optional ByVal itemId1 As Integer = 0, Optional ByVal itemId2 As Integer = 0, Optional ByVal itemId3 As Integer = 0)
        Dim ev As New csReportEvent()
        Dim user As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser()
        ev.Type = type
        If user IsNot Nothing Then
            ev.UserId = user.Id
            ev.GroupId = user.GroupId
        End If
        ev.SurveyId = surveyId
        ev.IPAddress = SyvonixCommon.AppContext.GetIPAddress()
        ev(0) = itemId1
        ev(1) = itemId2
        ev(2) = itemId3
        ev.Save()
    End Sub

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

    Public Function GetFileName(ByVal path As String, ByVal withoutExtension As Boolean) As String
        path = path.Replace("\", "/")
        Return If(withoutExtension, IO.Path.GetFileNameWithoutExtension(path), IO.Path.GetFileName(path))
    End Function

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
