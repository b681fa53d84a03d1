Imports System.Net
Imports System.Net.Mail
Imports SyvonixCommon
Imports SyvonixDAL
Imports SyvonixSecurity.Cryptography
Imports SyvonixUsers

Namespace SyvonixExchange

    ''' <summary>Mail templates (AV_Emails, texts per language in AV_Email_Translation) and their sending through the
    ''' SMTP server of the settings. "??UserName??", "??UserLogin??", "??UserEmail??" take the user's values, "??FirstTimeLoginLink??" his first-time-login link.</summary>
    Public Class MailFactory

        ''' <summary>
        ''' GetMailTemplate loads its name and description; its texts are read lazily on the first
        ''' access to Translations, and Save writes back only what was loaded there.
        ''' </summary>
        Private Class MailTemplate
            Implements IMailTemplate
            Public Property Id As Integer Implements IMailTemplate.Id
            Public Property Name As String = "" Implements IMailTemplate.Name
            Public Property Description As String = "" Implements IMailTemplate.Description
            ''' <summary>
            ''' Stays Nothing until Translations is first read, so a template whose texts were never
            ''' touched saves no texts at all.
            ''' </summary>
            Private _translations As TranslationCollection
            Public ReadOnly Property Translations As IMailTemplateTranslationCollection Implements IMailTemplate.Translations
                Get
                    ' The texts load only once; later reads return the same collection, including
                    ' any updates made to it, not fresh rows from the database.
                    If _translations Is Nothing Then
                        _translations = New TranslationCollection()
                        Dim dr As IDataReader = QueryFactory.GetQuery().GetReader("SELECT * FROM AV_Email_Translation WHERE EmailId=?", Id)
                        ' A missing reader leaves the collection empty instead of failing.
                        While dr IsNot Nothing AndAlso dr.Read()
                            ' Update keys each row by its LanguageId, so if the table holds two
                            ' rows for one language, the last row read wins.
                            _translations.Update(New MailTemplateTranslation With {.LanguageId = CInt(dr("LanguageId")), .Subject = dr("Subject") & "", .Body = dr("Body") & "", .Attachments = dr("Attachments") & ""})
                        End While
                    End If
                    Return _translations
                End Get
            End Property
            ''' <summary>Stores name, description and the texts read or updated; a new template gets its id.</summary>
            Public Function Save() As Boolean Implements IMailTemplate.Save
                Dim query As Query = QueryFactory.GetQuery()
                ' Id 0 marks a template never stored, so its row is inserted; any other Id updates
                ' the existing row.
                If Id = 0 Then
                    If Not query.Insert("INSERT INTO AV_Emails (Name,Description) VALUES (?,?)", Id, Name, Description) Then Return False
                ElseIf Not query.Execute("UPDATE AV_Emails SET Name=?,Description=? WHERE EmailId=?", New Object() {Name, Description, Id}) Then
                    Return False
                End If
                ' If supplies an empty collection when texts were never loaded. Each language is
                ' deleted and then reinserted, which keeps one row per template and language. A
                ' failure partway returns False, and the languages already written stay written.
                For Each text As IMailTemplateTranslation In If(_translations, New TranslationCollection()).Values
                    ' Concatenating with "" stores an empty string instead of null when
                    ' Attachments was never set, as happens with texts made by
                    ' GetMailTemplateTranslation.
                    If Not query.Execute("DELETE FROM AV_Email_Translation WHERE EmailId=? AND LanguageId=?", New Object() {Id, text.LanguageId}) OrElse
                       Not query.Execute("INSERT INTO AV_Email_Translation (EmailId,LanguageId,Subject,Body,Attachments) VALUES (?,?,?,?,?)", New Object() {Id, text.LanguageId, text.Subject, text.Body, text.Attachments & ""}) Then Return False
                Next
                Return True
            End Function
            Public Function Delete() As Boolean Implements IMailTemplate.Delete
                Dim query As Query = QueryFactory.GetQuery()
                ' The texts are deleted first, and AndAlso deletes the template row only after
                ' that has succeeded.
                Return query.Execute("DELETE FROM AV_Email_Translation WHERE EmailId=?", Id) AndAlso query.Execute("DELETE FROM AV_Emails WHERE EmailId=?", Id)
            End Function
        End Class

        Private Class MailTemplateTranslation
            Implements IMailTemplateTranslation
            Public Property LanguageId As Integer Implements IMailTemplateTranslation.LanguageId
            Public Property Subject As String Implements IMailTemplateTranslation.Subject
            Public Property Body As String Implements IMailTemplateTranslation.Body
            Public Property Attachments As String Implements IMailTemplateTranslation.Attachments
        End Class

        ''' <summary>
        ''' Keys are LanguageId as a decimal string: language 3 is stored under "3", so lookups must
        ''' pass CStr of the id.
        ''' </summary>
        Private Class TranslationCollection
            Inherits Dictionary(Of String, IMailTemplateTranslation)
            Implements IMailTemplateTranslationCollection
            Public Function GetFromUniqueIdentifier(ByVal languageId As String) As IMailTemplateTranslation Implements IMailTemplateTranslationCollection.GetFromUniqueIdentifier
                Dim result As IMailTemplateTranslation = Nothing
                ' A missing language gives Nothing instead of throwing, which is what lets Send
                ' fall back to English.
                TryGetValue(languageId, result)
                Return result
            End Function
            Public Sub Update(ByVal translation As IMailTemplateTranslation) Implements IMailTemplateTranslationCollection.Update
                ' Indexer assignment adds or replaces, so updating one language twice keeps the
                ' later text.
                Me(CStr(translation.LanguageId)) = translation
            End Sub
        End Class

        Private Class MailTemplateCollection
            Inherits List(Of IMailTemplate)
            Implements IMailTemplateCollection
        End Class

        Private Class MailSender
            Implements IMailSender
            ''' <summary>
            ''' Cleared at the start of each Send, so it describes only the latest call.
            ''' </summary>
            Public ReadOnly Property LastException As Exception Implements IMailSender.LastException

            ''' <summary>Sends the template's text in the user's language (else English) to the user's address.</summary>
            Public Function Send(ByVal template As IMailTemplate, ByVal user As User) As Boolean Implements IMailSender.Send
                _LastException = Nothing
                Try
                    ' The two-operand If returns the second lookup only when the first is Nothing.
                    ' For example, a user whose language has no text gets the eng_uk text.
                    Dim text As IMailTemplateTranslation = If(template.Translations.GetFromUniqueIdentifier(CStr(user.LanguageId)), template.Translations.GetFromUniqueIdentifier(CStr(eLanguageId.eng_uk)))
                    ' The Catch below receives this exception, so a template with neither text
                    ' ends as False with this message in LastException.
                    If text Is Nothing Then Throw New InvalidOperationException("The e-mail template " & template.Id & " has no text.")
                    Dim settings As AppSettings = AppSettings.GetInstance()
                    ' The sender comes from the settings and the recipient is the user's address
                    ' and name; Using disposes the message, with its attachments, and the client
                    ' after sending.
                    Using message As New MailMessage(New MailAddress(settings(AppSettings.eKey.Sender_Address), settings(AppSettings.eKey.Sender_DisplayName)), New MailAddress(user.Email, user.Name)),
                          client As New SmtpClient(settings(AppSettings.eKey.SmtpServer), Converter.ToInt(settings(AppSettings.eKey.SmtpPort)))
                        message.Subject = Fill(text.Subject, user)
                        message.Body = Fill(text.Body, user)
                        ' Attachments is split on ';' and only paths that exist on disk are
                        ' attached. An empty value yields one empty entry, which File.Exists
                        ' rejects.
                        For Each file As String In (text.Attachments & "").Split(";"c).Where(AddressOf IO.File.Exists)
                            message.Attachments.Add(New Attachment(file))
                        Next
                        client.EnableSsl = Converter.ToBoolean(settings(AppSettings.eKey.SmtpEnableSsl))
                        ' Credentials are set only when a user name is configured; otherwise the
                        ' mail is sent without them.
                        If settings(AppSettings.eKey.SmtpUserName) <> "" Then client.Credentials = New NetworkCredential(settings(AppSettings.eKey.SmtpUserName), settings(AppSettings.eKey.SmtpPassword))
                        ' Any failure inside the Try, including bad addresses, settings or SMTP
                        ' errors, becomes a False return with the cause in LastException.
                        client.Send(message)
                    End Using
                    Return True
                Catch ex As Exception
                    _LastException = ex
                    Return False
                End Try
            End Function

            ''' <summary>
            ''' Replaces each placeholder in turn, and a null text becomes "" first. The link is
            ''' built even when the text has no ??FirstTimeLoginLink??, because it is an argument to
            ''' Replace.
            ''' </summary>
            Private Shared Function Fill(ByVal text As String, ByVal user As User) As String
                Return (text & "").Replace("??UserName??", user.Name).Replace("??UserLogin??", user.Login).Replace("??UserEmail??", user.Email) _
                    .Replace("??FirstTimeLoginLink??", FirstTimeLoginLink(user))
            End Function

            ''' <summary>The sign-in page's (URLOfApplication) first-time-login link of the user: "userId;date" in the scheme
            ''' that Authentificate.aspx and AccountActivation.aspx decrypt it with.</summary>
            Private Shared Function FirstTimeLoginLink(ByVal user As User) As String
                Dim crypto As New CryptographyEngine(CryptographyEngine.AlgorithmType.Triples)
                ' The plaintext is the user id, a semicolon and the current time as an OLE date
                ' number written with the invariant culture. For user 42 that is "42;" followed by
                ' a number with a dot as decimal separator, whatever the server's locale.
                Dim plain As String = user.Id & ";" & Date.Now.ToOADate().ToString(Globalization.CultureInfo.InvariantCulture)
                ' The key is itself the encryption of one fixed string under another, so the pages
                ' that decrypt must derive it the same way. UrlEncode keeps the ciphertext's
                ' special characters intact in the query string.
                Return AppSettings.GetInstance()(AppSettings.eKey.URLOfApplication) & "?FTL=" &
                    Web.HttpUtility.UrlEncode(crypto.Encrypt(plain, crypto.Encrypt("FTL_KEY_PLACEHOLDER", "CRYPTO_KEY_PLACEHOLDER")))
            End Function
        End Class

        ''' <summary>Queued mails: a user id and the template id; Start sends them all and traces each result in the day's
        ''' TracesDir\Logs\yyyyMMdd_TraceEmail.xml, the event viewer's e-mailing log (as the site's csEmailPool).</summary>
        Private Class MailPool
            Implements IMailPool
            ''' <summary>
            ''' Each entry pairs a user id, held as text, with the template id that was passed to
            ''' Add as activityId.
            ''' </summary>
            Private ReadOnly _queue As New List(Of KeyValuePair(Of String, Integer))
            Public Sub Add(ByVal destinations As String(), ByVal activityId As Integer) Implements IMailPool.Add
                ' Destinations that MathUsefull.IsNumber rejects are dropped without notice; Start
                ' later reads the rest with CInt as user ids.
                _queue.AddRange(destinations.Where(AddressOf MathUsefull.IsNumber).Select(Function(d) New KeyValuePair(Of String, Integer)(d, activityId)))
            End Sub
            Public Sub Start() Implements IMailPool.Start
                ' One sender serves the whole run, so after a failed send its LastException is
                ' that send's cause.
                Dim sender As IMailSender = GetMailSender()
                For Each item As KeyValuePair(Of String, Integer) In _queue
                    ' Template and user are loaded again for each entry, even when several entries
                    ' share a template. An exception here ends Start before the queue is cleared.
                    Dim template As IMailTemplate = GetMailTemplate(item.Value), user As New User(CInt(item.Key))
                    If sender.Send(template, user) Then
                        Trace(SyvonixLogs.LogEvent.eType.Information, "Email '" & template.Name & "'  successfully sent to " & user.Name, "{" & user.Email & "}")
                    Else
                        ' On failure, the cause's message follows the address in the trace
                        ' description.
                        Trace(SyvonixLogs.LogEvent.eType.Warning, "Cannot send the email '" & template.Name & "' to " & user.Name, "{" & user.Email & "}" & vbCrLf & sender.LastException.Message)
                    End If
                Next
                ' The queue is cleared only after the whole loop, so the pool can be filled and
                ' started again.
                _queue.Clear()
            End Sub
            Private Shared Sub Trace(ByVal type As SyvonixLogs.LogEvent.eType, ByVal title As String, ByVal description As String)
                ' The description passed on is the title followed by the details.
                SyvonixLogs.LogEvent.Trace(AppSettings.eKey.TracesDir, "_TraceEmail.xml", type, title, title & description, "SyvonixExchange.MailPool.Start()")
            End Sub
        End Class

        Public Shared Function GetMailTemplateCollection() As IMailTemplateCollection
            Dim list As New MailTemplateCollection()
            Dim dr As IDataReader = QueryFactory.GetQuery().GetReader("SELECT EmailId FROM AV_Emails ORDER BY Name")
            While dr IsNot Nothing AndAlso dr.Read()
                ' Runs one query per template on top of the id query; texts still wait until
                ' Translations is read.
                list.Add(GetMailTemplate(CInt(dr(0))))
            End While
            Return list
        End Function

        ''' <summary>The template of that id; one without name or text when none is recorded.</summary>
        Public Shared Function GetMailTemplate(ByVal id As Integer) As IMailTemplate
            ' Id is set even when no row matches, so the result cannot tell a missing template
            ' from an unnamed one.
            Dim template As New MailTemplate With {.Id = id}
            Dim dr As IDataReader = QueryFactory.GetQuery().GetReader("SELECT Name, Description FROM AV_Emails WHERE EmailId=?", id)
            If dr IsNot Nothing AndAlso dr.Read() Then
                template.Name = dr(0) & ""
                template.Description = dr(1) & ""
            End If
            Return template
        End Function

        Public Shared Function GetMailTemplate() As IMailTemplate
            ' Id 0 makes the first Save insert the row.
            Return New MailTemplate()
        End Function

        ''' <summary>A new, empty text of a template in that language (to Translations.Update).</summary>
        Public Shared Function GetMailTemplateTranslation(ByVal languageId As Integer) As IMailTemplateTranslation
            ' Attachments stays Nothing; Save stores it as "" and Send treats it as no
            ' attachments.
            Return New MailTemplateTranslation With {.LanguageId = languageId, .Subject = "", .Body = ""}
        End Function

        Public Shared Function GetMailSender() As IMailSender
            Return New MailSender()
        End Function

        Public Shared Function GetMailPool() As IMailPool
            ' Each call gives a new pool with its own queue, so entries added to one pool are not
            ' seen by another.
            Return New MailPool()
        End Function

    End Class

End Namespace
