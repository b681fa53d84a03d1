Imports SyvonixDAL

Namespace SyvonixUsers

    ''' <summary>A client company of AV_Companies (what the survey pages need of it).</summary>
    Public Class Company
        Public ReadOnly Property Id As Integer
        Public Property Name As String = ""
        Public ReadOnly Property Users As New UserCollection()

        Public Sub New(ByVal companyId As Integer)
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT CompanyName FROM AV_Companies WHERE CompanyId=?", companyId)
            If reader Is Nothing Then Return
            If reader.Read() Then
                _Id = companyId
                Name = reader(0) & ""
            End If
            reader.Close()
        End Sub

        Public Sub LoadUsers()
            Users.Load("SELECT UserId FROM AV_Users WHERE isDeleted=0 AND GroupId IN (SELECT GroupId FROM AV_Groups WHERE CompanyId=?)", Id)
        End Sub
    End Class

End Namespace
