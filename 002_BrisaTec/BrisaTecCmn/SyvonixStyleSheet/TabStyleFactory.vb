Imports SyvonixCommon
Imports SyvonixDAL
Imports SyvonixUsers

Namespace SyvonixStyleSheet

    ''' <summary>Table styles of AV_TabStyles, and those a user or a group may use.</summary>
    Public Class TabStyleFactory

        ''' <summary>
        ''' A style held in memory. Id stays 0 until it is inserted, and Save uses that to choose
        ''' between insert and update.
        ''' </summary>
        Private Class TabStyle
            Implements ITabStyle
            Public Property Id As Integer Implements ITabStyle.Id
            Public Property Name As String = "" Implements ITabStyle.Name
            Public Property Definition As String = "" Implements ITabStyle.Definition
            ''' <summary>
            ''' A new style defaults to level 1, the creator alone.
            ''' </summary>
            Public Property ApplyTo As Integer = 1 Implements ITabStyle.ApplyTo
            Public Property CreatedBy As Integer Implements ITabStyle.CreatedBy
            Public Property LastException As Exception Implements ITabStyle.LastException

            Public Function Save() As Boolean Implements ITabStyle.Save
                Dim q As Query = QueryFactory.GetQuery()
                ' The creator is set only at the first save. The update statement never changes
                ' UserId.
                If Id = 0 Then CreatedBy = AppContext.GetUserId()
                If If(Id = 0, q.Insert("INSERT INTO AV_TabStyles(Name,Definition,ApplyTo,UserId) VALUES(?,?,?,?)", Id, Name, Definition, ApplyTo, CreatedBy),
                        q.Execute("UPDATE AV_TabStyles SET Name=?,Definition=?,ApplyTo=? WHERE TabStyleId=?", Name, Definition, ApplyTo, Id)) Then Return True
                ' Save keeps the query's error for the caller and returns False.
                LastException = q.LastException
                Return False
            End Function

            Public Function Delete() As Boolean Implements ITabStyle.Delete
                Dim q As Query = QueryFactory.GetQuery()
                ' Deleting only marks the row. Visible skips marked rows, but GetTabStyle(id)
                ' still finds them.
                If q.Execute("UPDATE AV_TabStyles SET isDeleted=-1 WHERE TabStyleId=?", Id) Then Return True
                LastException = q.LastException
                Return False
            End Function
        End Class

        Private Class TabStyleCollection
            Inherits List(Of ITabStyle)
            Implements ITabStyleCollection
        End Class

        Private Shared Function Load(ByVal sql As String, ByVal ParamArray values() As Object) As TabStyleCollection
            Load = New TabStyleCollection()
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader(sql, values)
            ' A missing reader gives an empty collection.
            If reader Is Nothing Then Return Load
            While reader.Read()
                Load.Add(New TabStyle With {.Id = Converter.ToInt(reader("TabStyleId")), .Name = reader("Name") & "", .Definition = reader("Definition") & "",
                    .ApplyTo = Converter.ToInt(reader("ApplyTo")), .CreatedBy = Converter.ToInt(reader("UserId"))})
            End While
            reader.Close()
        End Function

        ''' <summary>Styles shared with everybody, with the company or group of the creator, or created by the user.</summary>
        Private Shared Function Visible(ByVal userId As Integer, ByVal groupId As Integer, ByVal companyId As Integer) As ITabStyleCollection
            ' A style is visible when shared with everybody, created by this user, or shared at
            ' group or company level with a creator in this group or company. For example, ApplyTo
            ' 2 by a member of group 5 shows for any GroupId 5. With LEFT JOIN, a style whose
            ' creator row is gone still shows when ApplyTo is 4 or the UserId matches.
            Return Load("SELECT s.* FROM AV_TabStyles s LEFT JOIN AV_Users u ON s.UserId=u.UserId LEFT JOIN AV_Groups g ON u.GroupId=g.GroupId WHERE s.isDeleted=0 AND " &
                "(s.ApplyTo=4 OR s.UserId=? OR (s.ApplyTo=2 AND u.GroupId=?) OR (s.ApplyTo=3 AND g.CompanyId=?)) ORDER BY s.TabStyleId", userId, groupId, companyId)
        End Function

        Public Shared Function GetCollection(ByVal user As User) As ITabStyleCollection
            Return Visible(user.Id, user.GroupId, user.CompanyId)
        End Function

        Public Shared Function GetCollection(ByVal group As Group) As ITabStyleCollection
            ' With -1 as the user, the group sees the shared styles of its group, its company and
            ' everybody, plus any whose UserId is -1.
            Return Visible(-1, group.Id, group.CompanyId)
        End Function

        ''' <summary>A new style.</summary>
        Public Shared Function GetTabStyle() As ITabStyle
            Return New TabStyle()
        End Function

        ''' <summary>The style with that id, Nothing when none.</summary>
        Public Shared Function GetTabStyle(ByVal id As Integer) As ITabStyle
            ' The query has no isDeleted filter. No row gives Nothing.
            Return Load("SELECT * FROM AV_TabStyles WHERE TabStyleId=?", id).FirstOrDefault()
        End Function

    End Class

End Namespace
