Imports SyvonixCommon
Imports SyvonixDAL

Namespace SyvonixUsers

    ''' <summary>A group of users of AV_Groups, in a company.</summary>
    Partial Public Class Group
        Implements IDbObject

        Public ReadOnly Property Id As Integer Implements IDbObject.Id
        Public Property Name As String = "" Implements IDbObject.Name
        ''' <summary>
        ''' Links the group to its company. AdministrateEntity.Contains climbs from a group to its
        ''' company through this value.
        ''' </summary>
        Public Property CompanyId As Integer
        ''' <summary>OLE Automation date when the group's licence ends, 0 for none.</summary>
        Public Property LicenceExpiration As Double
        Public Property LicenceEmail As Integer
        Public Property LicenceSendAlertTo As String = ""
        Public Property DisableConcurrentUsers As Integer
        Public Property DefaultTabStyle As Integer
        Public Property DefaultPlugIn As Integer
        Public Property DefaultSurvey As Integer
        Public ReadOnly Property IsDeleted As Boolean
        Public ReadOnly Property DeletionDate As Double Implements IDbObject.DeletionDate
        Public ReadOnly Property LastException As Exception
        ''' <summary>
        ''' Users stays Nothing until LoadUsers is called.
        ''' </summary>
        Public ReadOnly Property Users As UserCollection

        Public Sub New()
        End Sub

        ''' <summary>
        ''' When no row matches, Id stays 0 and the other properties keep their defaults.
        ''' </summary>
        Public Sub New(ByVal groupId As Integer)
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT * FROM AV_Groups WHERE GroupId=?", groupId)
            If reader Is Nothing Then Return
            If reader.Read() Then Load(reader)
            reader.Close()
        End Sub

        Friend Sub Load(ByVal r As IDataRecord)
            _Id = Converter.ToInt(r("GroupId"))
            ' Appending "" turns DBNull text into empty strings, here and for LicenceSendAlertTo.
            Name = r("GroupName") & ""
            CompanyId = Converter.ToInt(r("CompanyId"))
            LicenceExpiration = Converter.ToDouble(r("LicenceExpiration"))
            LicenceEmail = Converter.ToInt(r("LicenceEmail"))
            LicenceSendAlertTo = r("LicenceSendAlertTo") & ""
            DisableConcurrentUsers = Converter.ToInt(r("DisableConcurrentUsers"))
            DefaultTabStyle = Converter.ToInt(r("DefaultTabStyle"))
            DefaultPlugIn = Converter.ToInt(r("DefaultPlugIn"))
            DefaultSurvey = Converter.ToInt(r("DefaultSurvey"))
            _IsDeleted = Converter.ToBoolean(r("isDeleted"))
            _DeletionDate = Converter.ToDouble(r("DeletionDate"))
        End Sub

        ''' <summary>Fills Users with the group's users.</summary>
        Public Sub LoadUsers()
            _Users = New UserCollection(" AND AV_Users.GroupId=?", Id)
        End Sub

        Public Function Save() As Boolean Implements IDbObject.Save
            ' The licence is checked only for a new group.
            If Id = 0 AndAlso EntityStore.UserLicenceRefuses(_LastException) Then Return False
            ' The column list and the value list must stay in the same order. Name comes first
            ' because SaveRow rejects an empty first value.
            Dim newId As Integer = EntityStore.SaveRow("AV_Groups", "GroupId", Id, "GroupName,CompanyId,LicenceExpiration,LicenceEmail,LicenceSendAlertTo,DisableConcurrentUsers,DefaultTabStyle,DefaultPlugIn,DefaultSurvey",
                _LastException, Name, CompanyId, LicenceExpiration, LicenceEmail, LicenceSendAlertTo, DisableConcurrentUsers, DefaultTabStyle, DefaultPlugIn, DefaultSurvey)
            ' Id changes only on success, so a failed insert leaves it at 0 and a later Save
            ' inserts again.
            If newId <> 0 Then _Id = newId
            Return newId <> 0
        End Function

        ''' <summary>Moves the group and its users to the recycle bin.</summary>
        Public Function Delete() As Boolean Implements IDbObject.Delete
            ' The group is marked first. If no group row matches, DeleteRows fails and AndAlso
            ' leaves the users untouched. Only users not already deleted are marked, so earlier
            ' deleted users keep their own DeletionDate.
            Return EntityStore.DeleteRows("AV_Groups", "GroupId=?", _LastException, Id) AndAlso EntityStore.DeleteDependentRows("AV_Users", "GroupId=? AND isDeleted=0", _LastException, Id)
        End Function

    End Class

End Namespace
