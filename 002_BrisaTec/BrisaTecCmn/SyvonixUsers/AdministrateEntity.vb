Imports SyvonixDAL

Namespace SyvonixUsers

    ''' <summary>The companies, groups and users that a user administers (AV_Users_Admin).</summary>
    Public Class AdministrateEntity
        Public Enum eEntityType
            User = 1
            Group = 2
            Company = 3
            Every = 4
        End Enum

        Private ReadOnly _items As New List(Of KeyValuePair(Of eEntityType, Integer))

        Public Sub New(ByVal userId As Integer)
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT ItemType, ItemId FROM AV_Users_Admin WHERE UserId=?", userId)
            If reader Is Nothing Then Return
            While reader.Read()
                _items.Add(New KeyValuePair(Of eEntityType, Integer)(CType(CInt(reader(0)), eEntityType), CInt(reader(1))))
            End While
            reader.Close()
            If userId = 1 Then _items.Add(New KeyValuePair(Of eEntityType, Integer)(eEntityType.Every, 0))
        End Sub

        ''' <summary>True when the entity, its group, its company or everybody is administered.</summary>
        Public Function Contains(ByVal id As Integer, ByVal type As eEntityType) As Boolean
            If _items.Exists(Function(i) i.Key = eEntityType.Every OrElse (i.Key = type AndAlso i.Value = id)) Then Return True
            If type = eEntityType.User Then Return Contains(New User(id).GroupId, eEntityType.Group)
            If type <> eEntityType.Group Then Return False
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT CompanyId FROM AV_Groups WHERE GroupId=?", id)
            Dim companyId As Integer = If(reader IsNot Nothing AndAlso reader.Read(), CInt(reader(0)), 0)
            Return companyId <> 0 AndAlso Contains(companyId, eEntityType.Company)
        End Function
    End Class

End Namespace
