Imports SyvonixDAL

Namespace SyvonixUsers

    Public Class GroupFactory

        ''' <summary>The group (not deleted) of that name, Nothing when none.</summary>
        Public Shared Function GetGroupByName(ByVal name As String) As Group
            Dim dr As IDataReader = QueryFactory.GetQuery().GetReader("SELECT GroupId FROM AV_Groups WHERE GroupName=? AND isDeleted=0", name)
            If dr Is Nothing OrElse Not dr.Read() Then Return Nothing
            Return New Group(CInt(dr(0)))
        End Function

    End Class

End Namespace
