''' <summary>Helpers shared by the site's pages.</summary>
Public Module mdUsefull

    Public Function isFileExists(ByVal path As String) As Boolean
        Return Not String.IsNullOrEmpty(path) AndAlso IO.File.Exists(path)
    End Function

    Public Function HtmlEncode(ByVal text As String) As String
        Return SyvonixCommon.Converter.HTMLEncode(text)
    End Function

    ''' <summary>True for True, a non-zero number, "true" and "-1"; False for anything else.</summary>
    Public Function GetBoolean(ByVal value As Object) As Boolean
        Try
            Return SyvonixCommon.Converter.ToBoolean(value)
        Catch ex As FormatException
            Return False
        End Try
    End Function

    ''' <summary>A Date, or a date given as an OLE Automation number or as dd/MM/yyyy text, written in format; "" when it is no date.</summary>
    Public Function TransformDateToString(ByVal value As Object, ByVal format As String) As String
        If TypeOf value Is Date Then Return CDate(value).ToString(format)
        Dim text As String = (value & "").Trim()
        Dim oaDate As Double, result As Date
        If Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, oaDate) Then Return Date.FromOADate(oaDate).ToString(format)
        If Date.TryParseExact(text, New String() {"dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, result) Then Return result.ToString(format)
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

    ''' <summary>Writes an event of the signed-in user into the report database's Events.</summary>
    Public Sub TraceInReport(ByVal type As csReportEvent.eEventType, Optional ByVal surveyId As Integer = 0, Optional ByVal itemId As Integer = 0, Optional ByVal itemId2 As Integer = 0, Optional ByVal itemId3 As Integer = 0)
        Dim user As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser()
        Dim ev As New csReportEvent With {.Type = type, .SurveyId = surveyId, .IPAddress = SyvonixCommon.AppContext.GetIPAddress()}
        If user IsNot Nothing Then
            ev.UserId = user.Id
            ev.GroupId = user.GroupId
            ev.CompanyId = user.CompanyId
        End If
        ev(0) = itemId
        ev(1) = itemId2
        ev(2) = itemId3
        ev.Save()
    End Sub

    ''' <summary>The survey that the main screen opens after sign-in: the user's DefaultSurveyId, for 0 ("Last survey open") the survey of
    ''' his latest OpenSurvey event. 0 when there is none: for -1 ("Don't open survey"), before he opened one, or when the survey no longer exists.</summary>
    Public Function GetSurveyToOpen(ByVal user As SyvonixUsers.User) As Integer
        Dim surveyId As Integer = user.DefaultSurveyId
        If surveyId = 0 Then
            Dim reader As IDataReader = SyvonixDAL.QueryFactory.GetQuery(SyvonixCommon.AppSettings.GetInstance()(SyvonixCommon.AppSettings.eKey.csReportQueryString)).GetReader(
                "SELECT SurveyId FROM Events WHERE EventType=? AND UserId=? ORDER BY EventId DESC", CInt(csReportEvent.eEventType.OpenSurvey), user.Id)
            If reader IsNot Nothing Then
                If reader.Read() Then surveyId = SyvonixCommon.Converter.ToInt(reader("SurveyId"))
                reader.Close()
            End If
        End If
        If surveyId <= 0 Then Return 0
        Dim survey As SyvonixSurvey.ISurvey = SyvonixSurvey.SurveyFactory.GetSurvey(surveyId)
        Return If(survey Is Nothing OrElse survey.IsDeleted, 0, surveyId)
    End Function

    ''' <summary>One node of an XML list file: id, caption, node type and further attributes (a="v"). Id and caption come
    ''' out encoded once, whether the caller hands them in plain or already encoded.</summary>
    Public Function GetXmlNodeListAsString(ByVal id As String, ByVal caption As String, ByVal type As String, ByVal extraAttributes As String) As String
        Return "<node id=""" & EncodeOnce(id) & """ caption=""" & EncodeOnce(caption) & """ type=""" & type & """ " & extraAttributes & "/>"
    End Function

    ''' <summary>text escaped for an XML attribute; an entity that it already holds ("&amp;", "&#39;") stays as it is.</summary>
    Private Function EncodeOnce(ByVal text As String) As String
        Return Regex.Replace(text & "", "&(?!(?:amp|lt|gt|quot|apos|#\d+|#x[0-9a-fA-F]+);)|[<>""']", Function(m) Security.SecurityElement.Escape(m.Value))
    End Function

    ''' <summary>Writes the tree of companies, groups and users into the temporary folder: root.xml (companies, after
    ''' everybody when withEverybody), Company_id.xml (its groups) and Group_id.xml (its users). Node ids are the prefix,
    ''' a, c, g or u and the id; node types are -1 everybody, 0 company, 1 group, 2 user. Gives the folder.</summary>
    Public Function WriteXmlsOfCompanies(ByVal folder As String, Optional ByVal prefix As String = "", Optional ByVal withEverybody As Boolean = False) As String
        Dim path As String = SyvonixCommon.AppContext.GetTempDirectory() & folder
        IO.Directory.CreateDirectory(path)
        Dim root As New StringBuilder(If(withEverybody, GetXmlNodeListAsString(prefix & "a0", "Every body", "-1", ""), ""))
        Dim groups As New SyvonixUsers.GroupCollection()
        Dim users As New SyvonixUsers.UserCollection()
        For Each company As SyvonixUsers.Company In New SyvonixUsers.CompanyCollection()
            root.Append(GetXmlNodeListAsString(prefix & "c" & company.Id, company.Name, "0", ""))
            WriteXmlList(path & "Company_" & company.Id & ".xml", String.Concat(groups.Where(Function(g) g.CompanyId = company.Id).Select(Function(g) GetXmlNodeListAsString(prefix & "g" & g.Id, g.Name, "1", ""))))
        Next
        For Each group As SyvonixUsers.Group In groups
            WriteXmlList(path & "Group_" & group.Id & ".xml", String.Concat(users.Where(Function(u) u.GroupId = group.Id).Select(Function(u) GetXmlNodeListAsString(prefix & "u" & u.Id, u.Name, "2", ""))))
        Next
        WriteXmlList(path & "root.xml", root.ToString())
        Return path
    End Function

    Private Sub WriteXmlList(ByVal path As String, ByVal nodes As String)
        IO.File.WriteAllText(path, "<ROOT>" & nodes & "</ROOT>", Encoding.UTF8)
    End Sub

    ''' <summary>How many users exist (not deleted).</summary>
    Public Function GetUserCount() As Integer
        Return New SyvonixUsers.UserCollection().Count
    End Function

    ''' <summary>The whole part of a number (the day of an OLE Automation date).</summary>
    Public Function GetAbsoluteNumber(ByVal value As Double) As Double
        Return Math.Floor(value)
    End Function

    Public Function ToDate(ByVal text As String) As Date
        Return Date.ParseExact(text.Trim(), "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>True when password is the signed-in user's.</summary>
    Public Function IsValidPassword(ByVal password As String) As Boolean
        Dim user As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser()
        Return user IsNot Nothing AndAlso user.CheckPassword(password)
    End Function

    ''' <summary>Writes an uploaded file; the error, if any, is in the result.</summary>
    Public Function SaveUploadedFile(ByVal path As String, ByVal data As Byte()) As csError
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
            IO.File.WriteAllBytes(path, data)
            Return New csError()
        Catch ex As Exception
            Return New csError(ex, "mdUsefull.SaveUploadedFile()", "", "", csError.eCustomError.eUNKNOWN)
        End Try
    End Function

    Public Enum eAVSState
        eStopped = SyvonixCommon.Constants.eUpdateState.ARRETE
        eRunning = SyvonixCommon.Constants.eUpdateState.ENCOURS
        eToFinish = SyvonixCommon.Constants.eUpdateState.ATERMINER
    End Enum

    Private Function UpdateStatePath() As String
        Return SyvonixCommon.AppSettings.GetInstance()(SyvonixCommon.AppSettings.eKey.eServerRootPath) & "ServerResources\UpdateState.xml"
    End Function

    ''' <summary>Writes the state of the update into ServerResources\UpdateState.xml.</summary>
    Public Sub WriteUpdateState(ByVal state As eAVSState)
        IO.File.WriteAllText(UpdateStatePath(), "<root state=""" & CInt(state) & """/>", Encoding.UTF8)
    End Sub

    ''' <summary>The state that UpdateState.xml holds, stopped when there is none.</summary>
    Public Function GetStateOfUpdate() As SyvonixCommon.Constants.eUpdateState
        If Not isFileExists(UpdateStatePath()) Then Return SyvonixCommon.Constants.eUpdateState.ARRETE
        Dim doc As New Xml.XmlDocument()
        doc.Load(UpdateStatePath())
        Return CType(SyvonixCommon.Converter.ToInt(doc.DocumentElement.GetAttribute("state")), SyvonixCommon.Constants.eUpdateState)
    End Function

    ''' <summary>Removes the folders that a former update left in ServerResources (created when missing); the files stay.</summary>
    Public Sub cleanServerResources()
        Dim folder As String = SyvonixCommon.AppSettings.GetInstance()(SyvonixCommon.AppSettings.eKey.eServerRootPath) & "ServerResources"
        For Each subFolder As IO.DirectoryInfo In IO.Directory.CreateDirectory(folder).GetDirectories()
            subFolder.Delete(True)
        Next
    End Sub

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
    ''' <summary>Font styles of the chart dialogs (ChartFont.Style: 1 bold + 2 italic).</summary>
    Public Enum eFontStyle
        Standard = 0
        Bold = 1
        Italic = 2
        BoldItalic = 3
    End Enum

    Public Function GetFontStyle(ByVal font As SyvonixChart.ChartFont) As eFontStyle
        Return CType(font.Style And 3, eFontStyle)
    End Function

    ''' <summary>Node types of the client lists: a folder, an item of a folder.</summary>
    Public Enum eNodeType
        Folder = 0
        FolderContent = 1
    End Enum

    ''' <summary>The encoding of the XML files the pages write.</summary>
    Public Function getEncoding() As Text.Encoding
        Return New Text.UTF8Encoding(False)
    End Function

    ''' <summary>Deletes the folder and its content; when silent, a failure is ignored.</summary>
    Public Sub DeleteFolder(ByVal path As String, ByVal silent As Boolean)
        Try
            IO.Directory.Delete(path, True)
        Catch ex As Exception When silent
        End Try
    End Sub
    ''' <summary>Whether the administrator may see the company: he administers it or one of its groups.</summary>
    Public Function IsAvailableCompany(ByVal admin As SyvonixUsers.AdministrateEntity, ByVal right As SyvonixUsers.Right, ByVal company As SyvonixUsers.Company) As Boolean
        company.LoadGroups()
        Return admin.Contains(company.Id, SyvonixUsers.AdministrateEntity.eEntityType.Company) OrElse company.Groups.Any(Function(g) IsAvailableGroup(admin, right, g))
    End Function

    ''' <summary>Whether the administrator may see the group: he administers it (or its company) or one of its users.</summary>
    Public Function IsAvailableGroup(ByVal admin As SyvonixUsers.AdministrateEntity, ByVal right As SyvonixUsers.Right, ByVal group As SyvonixUsers.Group) As Boolean
        group.LoadUsers()
        Return admin.Contains(group.Id, SyvonixUsers.AdministrateEntity.eEntityType.Group) OrElse group.Users.Any(Function(u) IsAvailableUser(admin, right, u))
    End Function

    Public Function IsAvailableUser(ByVal admin As SyvonixUsers.AdministrateEntity, ByVal right As SyvonixUsers.Right, ByVal user As SyvonixUsers.User) As Boolean
        Return admin.Contains(user.Id, SyvonixUsers.AdministrateEntity.eEntityType.User)
    End Function

    ''' <summary>
    ''' True only when the file's full path starts with the folder's full path plus a separator. The
    ''' added separator stops a sibling folder such as "Logs2" from matching. Case is ignored, and
    ''' any exception gives False.
    ''' </summary>
    Public Function IsInsideFolder(ByVal strFolder As String, ByVal strFilePath As String) As Boolean
        Try
            Dim strBase As String = IO.Path.GetFullPath(strFolder)
            If Not strBase.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
                strBase &= IO.Path.DirectorySeparatorChar
            End If
            Return IO.Path.GetFullPath(strFilePath).StartsWith(strBase, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

End Module
