Imports SyvonixCommon
Imports SyvonixDAL

Namespace SyvonixUsers

    ''' <summary>A group of AV_Groups (what the survey pages need of it).</summary>
    Public Class Group
        Public ReadOnly Property Id As Integer
        Public Property Name As String = ""
        Public ReadOnly Property Users As New UserCollection()

        Public Sub New(ByVal groupId As Integer)
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT GroupName FROM AV_Groups WHERE GroupId=?", groupId)
            If reader Is Nothing Then Return
            If reader.Read() Then
                _Id = groupId
                Name = reader(0) & ""
            End If
            reader.Close()
        End Sub

        Public Sub LoadUsers()
            Users.Load("SELECT UserId FROM AV_Users WHERE GroupId=? AND isDeleted=0", Id)
        End Sub
    End Class

End Namespace
