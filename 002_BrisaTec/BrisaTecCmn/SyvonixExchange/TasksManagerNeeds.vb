Imports System.Net.Mail
Imports SyvonixCommon
Imports SyvonixDAL

' The least of the mail part that the tasks part calls, until the mail part lands.
Namespace SyvonixExchange

    Public Interface IMailPool
        Sub Add(ByVal destinations As String(), ByVal activityId As Integer)
        Sub Start()
    End Interface

    Public Interface IMailTemplate
        ReadOnly Property Id As Integer
        ReadOnly Property Name As String
    End Interface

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

        Public Shared Function GetMailTemplate(ByVal id As Integer) As IMailTemplate
            Return GetMailTemplateCollection().FirstOrDefault(Function(t) t.Id = id)
        End Function

        Public Shared Function GetMailSender() As IMailSender
            Return New MailSender()
        End Function

        Private Class MailPool
            Implements IMailPool
            Private ReadOnly _queue As New List(Of KeyValuePair(Of String, Integer))
            Public Sub Add(ByVal destinations As String(), ByVal activityId As Integer) Implements IMailPool.Add
                _queue.AddRange(destinations.Select(Function(d) New KeyValuePair(Of String, Integer)(d, activityId)))
            End Sub
            Public Sub Start() Implements IMailPool.Start
            End Sub
        End Class

        Public Shared Function GetMailPool() As IMailPool
            Return New MailPool()
        End Function

        Public Shared Function GetMailTemplateCollection() As IMailTemplateCollection
            Dim list As New MailTemplateCollection()
            Dim dr As IDataReader = QueryFactory.GetQuery().GetReader("SELECT EmailId, Name FROM AV_Emails ORDER BY Name")
            If dr Is Nothing Then Return list
            Using dr
                While dr.Read()
                    list.Add(New MailTemplate With {.Id = CInt(dr(0)), .Name = dr(1) & ""})
                End While
            End Using
            Return list
        End Function

    End Class

End Namespace
