Imports SyvonixCommon
Imports SyvonixDAL

Namespace SyvonixUsers

    ''' <summary>A client company of AV_Companies.</summary>
    Partial Public Class Company
        Implements IDbObject

        ''' <summary>
        ''' Id is 0 until the first successful save, and Save inserts while it is 0.
        ''' </summary>
        Public ReadOnly Property Id As Integer Implements IDbObject.Id
        Public Property Name As String = "" Implements IDbObject.Name
        ''' <summary>The user who created the company (set when it is first saved).</summary>
        Public ReadOnly Property CreatedBy As Integer
        Public ReadOnly Property IsDeleted As Boolean
        Public ReadOnly Property DeletionDate As Double Implements IDbObject.DeletionDate
        Public ReadOnly Property LastException As Exception
        ''' <summary>
        ''' Groups and Users stay Nothing until LoadGroups or LoadUsers is called.
        ''' </summary>
        Public ReadOnly Property Groups As GroupCollection
        Public ReadOnly Property Users As UserCollection

        Public Sub New()
        End Sub

        ''' <summary>
        ''' When no row matches, every property keeps its default and Id stays 0.
        ''' </summary>
        Public Sub New(ByVal companyId As Integer)
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT * FROM AV_Companies WHERE CompanyId=?", companyId)
            If reader Is Nothing Then Return
            If reader.Read() Then Load(reader)
            reader.Close()
        End Sub

        Friend Sub Load(ByVal r As IDataRecord)
            _Id = Converter.ToInt(r("CompanyId"))
            ' Appending "" turns a DBNull name into an empty string.
            Name = r("CompanyName") & ""
            _CreatedBy = Converter.ToInt(r("CreatedBy"))
            _IsDeleted = Converter.ToBoolean(r("isDeleted"))
            _DeletionDate = Converter.ToDouble(r("DeletionDate"))
        End Sub

        Public Sub LoadGroups()
            _Groups = New GroupCollection(" AND CompanyId=?", Id)
        End Sub

        Public Sub LoadUsers()
            ' Users are selected by the company of their group, through AV_Groups.CompanyId.
            _Users = New UserCollection(" AND AV_Groups.CompanyId=?", Id)
        End Sub

        Public Function Save() As Boolean Implements IDbObject.Save
            ' The licence is checked only when inserting a new company.
            If Id = 0 AndAlso EntityStore.UserLicenceRefuses(_LastException) Then Return False
            ' CreatedBy is set before SaveRow so the insert writes it. An update writes back the
            ' loaded value.
            If Id = 0 Then _CreatedBy = AppContext.GetUserId()
            ' SaveRow rejects an empty Name (the first value), returns 0 and puts the error in
            ' _LastException.
            Dim newId As Integer = EntityStore.SaveRow("AV_Companies", "CompanyId", Id, "CompanyName,CreatedBy", _LastException, Name, CreatedBy)
            ' On failure Id keeps its old value.
            If newId <> 0 Then _Id = newId
            Return newId <> 0
        End Function

        ''' <summary>Moves the company, its groups and their users to the recycle bin.</summary>
        Public Function Delete() As Boolean Implements IDbObject.Delete
            ' Order: users, then groups, then the company. AndAlso stops at the first failure. The
            ' dependent steps succeed even when no row matches, but DeleteRows on AV_Companies
            ' returns False when no company row matches, for example when Id is 0.
            Return EntityStore.DeleteDependentRows("AV_Users", "isDeleted=0 AND GroupId IN (SELECT GroupId FROM AV_Groups WHERE CompanyId=? AND isDeleted=0)", _LastException, Id) AndAlso
                EntityStore.DeleteDependentRows("AV_Groups", "CompanyId=? AND isDeleted=0", _LastException, Id) AndAlso EntityStore.DeleteRows("AV_Companies", "CompanyId=?", _LastException, Id)
        End Function

    End Class

End Namespace
