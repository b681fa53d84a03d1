Imports SyvonixDAL

' The least of SyvonixUsers that the configuration pages call, until the users part lands.
Namespace SyvonixUsers

    ''' <summary>The users that are not deleted.</summary>
    Public Class UserCollection
        Inherits List(Of User)

        Public Sub New()
            Dim dr As IDataReader = QueryFactory.GetQuery().GetReader("SELECT UserId FROM AV_Users WHERE isDeleted=0")
            If dr Is Nothing Then Return
            Using dr
                While dr.Read()
                    Add(New User(CInt(dr("UserId"))))
                End While
            End Using
        End Sub

        Public Function GetObjectById(ByVal id As Integer) As Object
            Return Find(Function(u) u.Id = id)
        End Function
    End Class

End Namespace
