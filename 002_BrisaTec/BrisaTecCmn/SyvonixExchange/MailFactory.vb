Imports System.Net.Mail
Imports SyvonixCommon
Imports SyvonixDAL

Namespace SyvonixExchange

    ''' <summary>Mail templates of AV_Emails, sent in the user's language through the SMTP server of the settings
    ''' (the least the administration pages need; the mail issue owns this type).</summary>
    Public Class MailFactory

        Private Class MailTemplate
            Implements IMailTemplate
            Public Property Id As Integer Implements IMailTemplate.Id
            Public Property Name As String Implements IMailTemplate.Name
        End Class

        Private Class MailTemplateCollection
            Inherits List(Of IMailTemplate)
            Implements IMailTemplateCollection
        End Class

        Private Class MailSender
            Implements IMailSender
            Public Property LastException As Exception Implements IMailSender.LastException

            Public Function Send(ByVal template As IMailTemplate, ByVal user As SyvonixUsers.User) As Boolean Implements IMailSender.Send
                Try
                    Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT Subject,Body FROM AV_Email_Translation WHERE EmailId=? ORDER BY LanguageId=? DESC, LanguageId=2057 DESC", template.Id, user.LanguageId)
                    If Not reader.Read() Then Throw New InvalidOperationException("The mail template " & template.Id & " has no text.")
                    Dim fill As Func(Of String, String) = Function(t) (t & "").Replace("??UserName??", user.Name).Replace("??UserLogin??", user.Login)
                    Dim settings As AppSettings = AppSettings.GetInstance()
                    Using message As New MailMessage("noreply@localhost", user.Email, fill(reader("Subject")), fill(reader("Body"))),
                          client As New SmtpClient(settings(AppSettings.eKey.SmtpServer), Converter.ToInt(settings(AppSettings.eKey.SmtpPort)))
                        client.Send(message)
                    End Using
                    Return True
                Catch ex As Exception
                    LastException = ex
                    Return False
                End Try
            End Function
        End Class

        Public Shared Function GetMailTemplateCollection() As IMailTemplateCollection
            Dim list As New MailTemplateCollection()
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT EmailId,Name FROM AV_Emails ORDER BY EmailId")
            While reader IsNot Nothing AndAlso reader.Read()
                list.Add(New MailTemplate With {.Id = Converter.ToInt(reader("EmailId")), .Name = reader("Name") & ""})
            End While
            Return list
        End Function

        Public Shared Function GetMailTemplate(ByVal id As Integer) As IMailTemplate
            Return GetMailTemplateCollection().FirstOrDefault(Function(t) t.Id = id)
        End Function

        Public Shared Function GetMailSender() As IMailSender
            Return New MailSender()
        End Function

    End Class

End Namespace
