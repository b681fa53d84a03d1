Imports SyvonixDAL

Namespace SyvonixUsers

    Public Class UserFactory

        ''' <summary>The user (not deleted) of that display name, Nothing when none.</summary>
        Public Shared Function GetUserByName(ByVal name As String) As User
            Dim dr As IDataReader = QueryFactory.GetQuery().GetReader("SELECT UserId FROM AV_Users WHERE UserName=? AND isDeleted=0", name)
            If dr Is Nothing OrElse Not dr.Read() Then Return Nothing
            Return New User(CInt(dr(0)))
        End Function

    End Class

End Namespace
