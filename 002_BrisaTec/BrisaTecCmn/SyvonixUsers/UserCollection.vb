Imports SyvonixDAL

Namespace SyvonixUsers

    ''' <summary>Users not deleted, by name.</summary>
    Partial Public Class UserCollection
        Inherits List(Of User)

        Public Sub New()
            Me.New("")
        End Sub

        Friend Sub New(ByVal where As String, ByVal ParamArray values() As Object)
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader(User.SELECT_SQL & " WHERE AV_Users.isDeleted=0" & where & " ORDER BY UserName", values)
            If reader Is Nothing Then Return
            While reader.Read()
                Dim item As New User()
                item.Load(reader)
                Add(item)
            End While
            reader.Close()
        End Sub

        ''' <summary>The user with that id, Nothing when none.</summary>
        Public Function GetObjectById(ByVal id As Integer) As User
            Return Find(Function(u) u.Id = id)
        End Function

        ''' <summary>Reloads the users of the open sessions, so that they see what was saved.</summary>
        Public Shared Sub ReloadUsersInformations()
            For Each session As SyvonixCommon.AppContext.UserSession In SyvonixCommon.AppContext.GetSessions()
                session.User = New User(session.User.Id)
                session.Right = New Right(session.User.RightId)
            Next
        End Sub

    End Class

End Namespace
