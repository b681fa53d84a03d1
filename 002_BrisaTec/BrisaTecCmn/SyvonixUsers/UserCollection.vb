Imports SyvonixDAL

Namespace SyvonixUsers

    Public Class UserCollection
        Inherits List(Of User)

        ''' <summary>Fills the list with the users whose ids the query gives.</summary>
        Friend Sub Load(ByVal sql As String, ByVal ParamArray values() As Object)
            Clear()
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader(sql, values)
            If reader Is Nothing Then Return
            While reader.Read()
                Add(New User(CInt(reader(0))))
            End While
            reader.Close()
        End Sub

        Public Function GetObjectById(ByVal id As Integer) As Object
            Return If(Find(Function(u) u.Id = id), New User(id))
        End Function

        ''' <summary>Users and their survey settings are read from the database at each use: nothing to refresh.</summary>
        Public Shared Sub ReloadUsersInformations()
        End Sub
    End Class

End Namespace
