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

        Public Shared Function GetMailTemplateCollection() As IEnumerable(Of IMailTemplate)
            Dim list As New List(Of IMailTemplate)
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
