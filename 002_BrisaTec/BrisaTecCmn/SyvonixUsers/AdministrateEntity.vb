Imports SyvonixDAL

Namespace SyvonixUsers

    ''' <summary>The companies, groups and users (or everybody) that a user administers: rows of AV_Users_Admin.</summary>
    Public Class AdministrateEntity

        ''' <summary>
        ''' Every is used with id 0 as a wildcard: AddAll stores (Every, 0), and Contains accepts
        ''' any entity when that pair is held.
        ''' </summary>
        Public Enum eEntityType
            User = 1
            Group = 2
            Company = 3
            Every = 4
        End Enum

        Private ReadOnly _userId As Integer
        ''' <summary>
        ''' Holds (type, id) pairs. Because it is a HashSet, adding the same pair twice keeps one
        ''' copy, so Save inserts each pair once.
        ''' </summary>
        Private ReadOnly _items As New HashSet(Of KeyValuePair(Of eEntityType, Integer))

        Public Sub New(ByVal userId As Integer)
            _userId = userId
            ' When GetReader gives Nothing, the set stays empty.
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT ItemType,ItemId FROM AV_Users_Admin WHERE UserId=?", userId)
            If reader Is Nothing Then Return
            While reader.Read()
                ' The stored ItemType number is cast to the enum without a range check.
                Add(SyvonixCommon.Converter.ToInt(reader("ItemId")), CType(SyvonixCommon.Converter.ToInt(reader("ItemType")), eEntityType))
            End While
            reader.Close()
        End Sub

        ''' <summary>
        ''' Changes only the in-memory set; the table changes when Save runs.
        ''' </summary>
        Public Sub Clear()
            _items.Clear()
        End Sub

        Public Sub AddAll()
            Add(0, eEntityType.Every)
        End Sub

        Public Sub Add(ByVal id As Integer, ByVal type As eEntityType)
            _items.Add(New KeyValuePair(Of eEntityType, Integer)(type, id))
        End Sub

        ''' <summary>True when the entity is administered, itself or through its group, its company or everybody.</summary>
        Public Function Contains(ByVal id As Integer, ByVal type As eEntityType) As Boolean
            ' A wildcard or a direct match wins at once; otherwise the check climbs from user to
            ' group to company. Example: user 7 is in group 3 of company 2, and only (Company, 2)
            ' is held. Contains(7, User) calls Contains(3, Group), which calls Contains(2,
            ' Company), which gives True. A company or Every without a match falls through to
            ' False.
            If _items.Contains(New KeyValuePair(Of eEntityType, Integer)(eEntityType.Every, 0)) OrElse _items.Contains(New KeyValuePair(Of eEntityType, Integer)(type, id)) Then Return True
            Select Case type
                Case eEntityType.User
                    ' Each user check loads the user, and each group check loads the group, from
                    ' the database.
                    Dim user As New User(id)
                    Return Contains(user.GroupId, eEntityType.Group)
                Case eEntityType.Group
                    Return Contains(New Group(id).CompanyId, eEntityType.Company)
            End Select
            Return False
        End Function

        ''' <summary>Replaces the user's rows by the entities held now.</summary>
        Public Function Save() As Boolean
            Dim q As Query = QueryFactory.GetQuery()
            ' The old rows are deleted first. Because And (not AndAlso) is used, every insert
            ' still runs after a failure, and the result is False if any statement failed.
            Save = q.Execute("DELETE FROM AV_Users_Admin WHERE UserId=?", _userId)
            For Each item As KeyValuePair(Of eEntityType, Integer) In _items
                Save = Save And q.Execute("INSERT INTO AV_Users_Admin(UserId,ItemId,ItemType) VALUES(?,?,?)", _userId, item.Value, CInt(item.Key))
            Next
        End Function

    End Class

End Namespace
