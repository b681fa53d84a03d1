Imports System.Net.Sockets
Imports SyvonixCommon
Imports SyvonixExchange

''' <summary>Languages, translation files and e-mailing (with the first-time-login link that Authentificate.aspx decrypts) as LanguagesManagement, Export/ImportTranslation, EmailsManagement and AVTasksManager run them.</summary>
Public Class LanguageMailTests

    Private Shared ReadOnly Folder As String = TestDatabase.Folder

    <Fact>
    Public Sub LanguageIsAddedRenamedAndDisabled()
        ' With no stored language for 1031, GetLanguage gives an object whose Id is 0; SetLCID
        ' gives it that Id before the first Save.
        Dim language As ILanguage = LanguageFactory.GetLanguage(1031)
        Assert.Equal(0, language.Id)
        language.SetLCID(1031)
        language.Name = "German"
        Assert.True(language.Save())
        language = LanguageFactory.GetLanguage(1031)
        language.Name = "Deutsch"
        ' The second Save updates the stored language, now renamed and disabled.
        language.IsDisabled = True
        Assert.True(language.Save())
        Assert.Equal("Deutsch", LanguageFactory.GetLanguage(1031).Name)
        ' The entire collection includes disabled languages; the plain collection does not.
        Assert.Contains(LanguageFactory.GetEntireLanguageCollection(), Function(l) l.Id = 1031)
        Assert.DoesNotContain(LanguageFactory.GetLanguageCollection(), Function(l) l.Id = 1031)
        Assert.True(LanguageFactory.GetLanguage(1031).Delete())
        ' After Delete the language reads back with Id 0, as it did before it was added.
        Assert.Equal(0, LanguageFactory.GetLanguage(1031).Id)
    End Sub

    <Fact>
    Public Sub ExportedTranslationEditedAndImportedChangesTheCaption()
        ' Creates the temp root's "shared" folder before the export; the backslashes become
        ' slashes so the path works on any platform.
        Directory.CreateDirectory(AppContext.GetTempRootDirectory().Replace("\", "/") & "shared")
        Dim path As String = New Translation(eLanguageId.fra_fr).Export(New ArrayList From {"1"}, New ArrayList())
        Dim lines As List(Of String) = File.ReadAllLines(path).ToList()
        ' Each line is tab-separated with the key first; the line for tabLanguages is found and
        ' rewritten.
        Dim i As Integer = lines.FindIndex(Function(l) l.StartsWith("tabLanguages" & vbTab))
        ' The last field holds the French text, with \t and \n written as two-character escapes.
        lines(i) = "tabLanguages" & vbTab & "1" & vbTab & "0" & vbTab & "Languages" & vbTab & "Langues\tet\nlignes"
        File.WriteAllLines(path, lines)
        Assert.True(New Translation(eLanguageId.fra_fr).Import(path))
        ' Import turns the escapes into a real tab and line feed, and only the French translation
        ' changes: English still reads Languages.
        Assert.Equal("Langues" & vbTab & "et" & vbLf & "lignes", AppContext.GetTranslation(eLanguageId.fra_fr).Item("tabLanguages"))
        Assert.Equal("Languages", New Translation(eLanguageId.eng_uk).Item("tabLanguages"))
    End Sub

    <Fact>
    Public Sub FileThatIsNoExportIsRefused()
        Dim path As String = IO.Path.GetTempFileName()
        ' A tab-separated file without the export's layout.
        File.WriteAllText(path, "a" & vbTab & "b")
        Dim translation As New Translation(eLanguageId.fra_fr)
        Assert.False(translation.Import(path))
        ' A refused import returns False and leaves the reason in LastException.
        Assert.NotNull(translation.LastException)
    End Sub

    <Fact>
    Public Sub MailingSendsTheFilledTemplateToEachUserThroughSmtp()
        ' A random port from 2600 to 2899 for the SMTP sink, which writes each mail it receives as
        ' a file under mails.
        Dim port As Integer = 2600 + New Random().Next(300), mails As String = Folder & "mail/"
        Dim sink As Diagnostics.Process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("python3", """" & IO.Path.Combine(TestDatabase.Root, "stubs", "smtp_sink.py") & """ " & port & " """ & mails & """") With {.UseShellExecute = False})
        Try
            Dim settings As AppSettings = AppSettings.GetInstance()
            settings(AppSettings.eKey.SmtpServer) = "127.0.0.1"
            settings(AppSettings.eKey.SmtpPort) = CStr(port)
            settings(AppSettings.eKey.Sender_Address) = "brisatec@localhost"
            settings(AppSettings.eKey.URLOfApplication) = "http://127.0.0.1:8088/Authentificate.aspx"
            ' Tries up to 50 times, 100 ms apart, until the sink accepts a connection, so no mail
            ' is sent before it listens.
            For n As Integer = 1 To 50
                Try
                    Using New TcpClient("127.0.0.1", port)
                    End Using
                    Exit For
                Catch ex As SocketException
                    Threading.Thread.Sleep(100)
                End Try
            Next
            Dim pool As IMailPool = MailFactory.GetMailPool()
            ' User 1, the administrator, gets the new-account template; the file count checked
            ' right after Start shows the mail is sent before Start returns.
            pool.Add(New String() {"1", "", "x"}, eTemplateId.EmailNewUserAccount)
            pool.Start()
            Dim files() As String = Directory.GetFiles(mails)
            Assert.Single(files)
            Dim text As String = File.ReadAllText(files(0))
            Assert.Contains("Hello Administrator,", text)
            Assert.Contains("Your login is admin.", text)
            ' The first-time-login link carries the encrypted parameter after FTL=.
            Dim link As String = System.Text.RegularExpressions.Regex.Match(text, "http://127\.0\.0\.1:8088/Authentificate\.aspx\?FTL=(\S+)").Groups(1).Value
            Dim crypto As New SyvonixSecurity.Cryptography.CryptographyEngine(SyvonixSecurity.Cryptography.CryptographyEngine.AlgorithmType.Triples)
            ' The parameter is URL-decoded and decrypted with a key made by encrypting one fixed
            ' string with another; the plain text begins with the user's Id and a semicolon.
            Assert.StartsWith("1;", crypto.Decrypt(Web.HttpUtility.UrlDecode(link), crypto.Encrypt("FTL_KEY_PLACEHOLDER", "CRYPTO_KEY_PLACEHOLDER")))
            ' A template Id with no stored template makes Send return False.
            Assert.False(MailFactory.GetMailSender().Send(MailFactory.GetMailTemplate(99), New SyvonixUsers.User(1)))
        Finally
            ' Kill is in Finally, so the sink stops even when an assertion fails.
            sink.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub SitePoolRefreshedWhileSendingSendsEachMailOnceToTheEnd()
        Dim pool As New BrisaTec.csEmailPool(), users As New List(Of Integer)
        ' The handler records each user sent to and refreshes the pool after the first send.
        AddHandler pool.OnSend, Sub(mail, user)
                                    users.Add(user.Id)
                                    If users.Count = 1 Then pool.Refresh()
                                End Sub
        pool.Add(New Object() {1, 2, 3}, eTemplateId.EmailNewUserAccount)
        pool.StartEmailing()
        ' The refresh during the run neither drops nor repeats a mail: users 1, 2 and 3 get one
        ' each, in order, and the pool ends asleep.
        Assert.Equal({1, 2, 3}, users.ToArray())
        Assert.Equal(BrisaTec.csEmailPool.eState.Sleep, pool.Status)
    End Sub

    <Fact>
    Public Sub TemplateIsCreatedEditedAndDeleted()
        Dim template As IMailTemplate = MailFactory.GetMailTemplate()
        template.Name = "Temp"
        ' The translation made for fra_fr is later found under "1036", the identifier its
        ' collection keys it by.
        Dim text As IMailTemplateTranslation = MailFactory.GetMailTemplateTranslation(eLanguageId.fra_fr)
        text.Subject = "Bonjour"
        template.Translations.Update(text)
        Assert.True(template.Save())
        template = MailFactory.GetMailTemplate(template.Id)
        ' A body edited through the reloaded template must be stored by Save.
        template.Translations.GetFromUniqueIdentifier("1036").Body = "Salut ??UserName??"
        template.Description = "edited"
        Assert.True(template.Save())
        template = MailFactory.GetMailTemplate(template.Id)
        Assert.Equal("edited", template.Description)
        Assert.Equal("Salut ??UserName??", template.Translations.GetFromUniqueIdentifier("1036").Body)
        Assert.True(template.Delete())
        ' After Delete, no template named Temp is listed.
        Assert.DoesNotContain(MailFactory.GetMailTemplateCollection(), Function(t) t.Name = "Temp")
    End Sub

End Class
