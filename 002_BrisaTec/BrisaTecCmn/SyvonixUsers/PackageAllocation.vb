Imports SyvonixDAL
Imports SyvonixSurvey

Namespace SyvonixUsers

    ''' <summary>The package a group (UserId 0) or a user gets on a survey: the PackageId of its survey settings.</summary>
    Public Class PackageAllocation

        Public Property GroupId As Integer
        Public Property UserId As Integer
        Public Property PackageId As Integer
        Public Property SurveyId As Integer
        Public Property SurveyName As String = ""

        Public Sub New(ByVal groupId As Integer, ByVal userId As Integer, ByVal packageId As Integer, ByVal surveyId As Integer)
            Me.GroupId = groupId
            Me.UserId = userId
            Me.SurveyId = surveyId
            ' A packageId above 0 is kept as given. 0 or less reads the current PackageId from the
            ' settings, which is what the factory does by passing 0. This line must come last
            ' because Settings() uses GroupId, UserId and SurveyId.
            Me.PackageId = If(packageId > 0, packageId, Settings().PackageId)
        End Sub

        Private Function Settings() As ISurveySettings
            ' UserId 0 selects the group's settings; any other value selects the user's own
            ' settings through UserSettings.
            If UserId = 0 Then Return SurveySettingsFactory.GetByGroup(SurveyId, New Group(GroupId))
            Return SurveySettingsFactory.GetByUser(SurveyId, New User(UserId)).UserSettings
        End Function

        ''' <summary>True while no package is allocated.</summary>
        Public Function IsEmpty() As Boolean
            ' Covers both 0 and negative values.
            Return PackageId <= 0
        End Function

        ''' <summary>
        ''' Each read of these name properties loads a row from the database.
        ''' </summary>
        Public ReadOnly Property PackageName As String
            Get
                Return New Package(PackageId).Name
            End Get
        End Property

        Public ReadOnly Property GroupName As String
            Get
                Return New Group(GroupId).Name
            End Get
        End Property

        Public ReadOnly Property UserName As String
            Get
                Return New User(UserId).Name
            End Get
        End Property

        Public Function Save() As Boolean
            ' Settings are loaded fresh, and only their PackageId is replaced before saving.
            Dim s As ISurveySettings = Settings()
            s.PackageId = PackageId
            Return s.Save()
        End Function

    End Class

    Public Class PackageAllocationCollection
        Inherits List(Of PackageAllocation)
    End Class

    Public Class PackageAllocationFactory

        ''' <summary>The allocations of the groups and users that the user administers.</summary>
        Public Shared Function GetPackageAllocationsForCompany(ByVal userId As Integer) As List(Of PackageAllocation)
            ' Reads every row of AV_Survey_Settings. Each PackageAllocation loads its settings
            ' again, and Contains may load users and groups, so the database work grows with the
            ' row count.
            Dim admin As New AdministrateEntity(userId)
            Dim list As New List(Of PackageAllocation)
            Dim dr As IDataReader = QueryFactory.GetQuery().GetReader("SELECT SurveyId,GroupId,UserId FROM AV_Survey_Settings ORDER BY SurveyId")
            While dr IsNot Nothing AndAlso dr.Read()
                Dim allocation As New PackageAllocation(CInt(dr("GroupId")), CInt(dr("UserId")), 0, CInt(dr("SurveyId")))
                ' Keeps only allocations that have a package and whose group (for group rows) or
                ' user (for user rows) the user administers. User rows are matched also through
                ' their group and company.
                If Not allocation.IsEmpty() AndAlso If(allocation.UserId = 0, admin.Contains(allocation.GroupId, AdministrateEntity.eEntityType.Group), admin.Contains(allocation.UserId, AdministrateEntity.eEntityType.User)) Then list.Add(allocation)
            End While
            Return list
        End Function

        Public Shared Function GetEmptyCollection() As PackageAllocationCollection
            Return New PackageAllocationCollection()
        End Function

    End Class

End Namespace
