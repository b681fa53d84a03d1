Imports SyvonixCommon
Imports SyvonixDAL
Imports SyvonixSecurity.Cryptography

Namespace SyvonixUsers

    ''' <summary>A user of AV_Users; his company is the company of his group.</summary>
    Partial Public Class User
        Implements IDbObject

        ''' <summary>
        ''' The LEFT JOIN keeps users whose GroupId matches no group, and their CompanyId then comes
        ''' back null; callers append their own WHERE clause, as the constructor does with UserId=?.
        ''' </summary>
        Friend Const SELECT_SQL As String = "SELECT AV_Users.*,AV_Groups.CompanyId FROM AV_Users LEFT JOIN AV_Groups ON AV_Users.GroupId=AV_Groups.GroupId"

        ''' <summary>
        ''' 0 stands for a user not loaded or not yet saved: Save checks the licence for it,
        ''' CheckPassword refuses it and ReAssignData treats a target with 0 as not found.
        ''' </summary>
        Public ReadOnly Property Id As Integer Implements IDbObject.Id
        Public Property Name As String = "" Implements IDbObject.Name
        Public Property Email As String = ""
        Public Property Login As String = ""
        Public Property SAMAccountName As String = ""
        Public Property LanguageId As Integer = eLanguageId.eng_uk
        Public Property RightId As Integer
        Public Property GroupId As Integer
        Public Property CompanyId As Integer
        ''' <summary>
        ''' Builds a new Company from CompanyId on every read, so changing CompanyId changes the
        ''' company seen next time.
        ''' </summary>
        Public ReadOnly Property CompanyInfo As Company
            Get
                Return New Company(CompanyId)
            End Get
        End Property
        Public Property IsVirtual As Boolean
        Public Property IsDisabled As Boolean
        Public ReadOnly Property IsDeleted As Boolean
        Public ReadOnly Property DeletionDate As Double Implements IDbObject.DeletionDate
        Public ReadOnly Property AuthenticityToken As String = ""
        Public Property LastSubPopulationMode As Integer
        Public Property ProfileDefinitionViewMode As SyvonixSettings.eProfileDefinitionViewMode
        Public Property DefaultSurveyId As Integer
        Public Property UIPreferences As String = ""
        Public Property SurveyDirectory As String = ""
        Public Property LastKeywordSeparator As String = ""
        Public Property IsBreakLine As Boolean
        Public ReadOnly Property DateOfPasswordChange As Double
        Public ReadOnly Property LastException As Exception
        ''' <summary>
        ''' Only Load and a successful Save set the stored hash that CheckPassword compares against.
        ''' </summary>
        Friend ReadOnly Property PasswordHash As String = ""
        ''' <summary>
        ''' Nothing means no password change is pending; Save adds the password columns only when it
        ''' is set and clears it after success.
        ''' </summary>
        Private _newPassword As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' When the reader is Nothing or finds no row, the object keeps Id 0 and its default
        ''' values.
        ''' </summary>
        Public Sub New(ByVal userId As Integer)
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader(SELECT_SQL & " WHERE UserId=?", userId)
            If reader Is Nothing Then Return
            If reader.Read() Then Load(reader)
            reader.Close()
        End Sub

        ''' <summary>
        ''' Writes read-only properties through their backing fields; concatenating with "" turns a
        ''' null text column into an empty string, and CompanyId comes from the joined AV_Groups
        ''' row.
        ''' </summary>
        Friend Sub Load(ByVal r As IDataRecord)
            _Id = Converter.ToInt(r("UserId"))
            Name = r("UserName") & ""
            Email = r("Email") & ""
            Login = r("UserLogin") & ""
            SAMAccountName = r("SAMAccountName") & ""
            LanguageId = Converter.ToInt(r("LanguageId"))
            RightId = Converter.ToInt(r("RightId"))
            GroupId = Converter.ToInt(r("GroupId"))
            CompanyId = Converter.ToInt(r("CompanyId"))
            IsVirtual = Converter.ToBoolean(r("IsVirtual"))
            IsDisabled = Converter.ToBoolean(r("isDisabled"))
            _IsDeleted = Converter.ToBoolean(r("isDeleted"))
            _DeletionDate = Converter.ToDouble(r("DeletionDate"))
            _AuthenticityToken = r("AuthenticityToken") & ""
            LastSubPopulationMode = Converter.ToInt(r("LastSubPopulationMode"))
            ProfileDefinitionViewMode = CType(Converter.ToInt(r("ProfileDefinitionViewMode")), SyvonixSettings.eProfileDefinitionViewMode)
            DefaultSurveyId = Converter.ToInt(r("DefaultSurveyId"))
            UIPreferences = r("UIPreferences") & ""
            SurveyDirectory = r("SurveyDirectory") & ""
            LastKeywordSeparator = r("LastKeywordSeparator") & ""
            IsBreakLine = Converter.ToBoolean(r("IsBreakLine"))
            _DateOfPasswordChange = Converter.ToDouble(r("DateOfPasswordChange"))
            _PasswordHash = r("UserPassword") & ""
        End Sub

        ''' <summary>The new password in plain text; Save stores its hash and keeps it in the password history.</summary>
        Public WriteOnly Property Password As String
            Set(ByVal value As String)
                _newPassword = value
            End Set
        End Property

        ''' <summary>
        ''' MD5 through CryptographyEngine; concatenating with "" makes Nothing hash the same as an
        ''' empty string.
        ''' </summary>
        Private Shared Function Hash(ByVal password As String) As String
            Return New CryptographyEngine(CryptographyEngine.AlgorithmType.eMD5Cng).Encrypt(password & "")
        End Function

        Public Function Save() As Boolean Implements IDbObject.Save
            ' The licence is checked only when a new row would be inserted; UserLicenceRefuses
            ' fills LastException when it refuses.
            If Id = 0 AndAlso EntityStore.UserLicenceRefuses(_LastException) Then Return False
            ' Each column here must keep the same position as its value in the list below, or
            ' values land in the wrong columns.
            Dim columns As String = "UserName,UserLogin,Email,SAMAccountName,LanguageId,RightId,GroupId,IsVirtual,isDisabled,LastSubPopulationMode,ProfileDefinitionViewMode,DefaultSurveyId,UIPreferences,SurveyDirectory,LastKeywordSeparator,IsBreakLine"
            Dim values As New List(Of Object) From {Name, Login, Email, SAMAccountName, LanguageId, RightId, GroupId, Query.FormatBoolean(IsVirtual), Query.FormatBoolean(IsDisabled),
                LastSubPopulationMode, CInt(ProfileDefinitionViewMode), DefaultSurveyId, UIPreferences, SurveyDirectory, LastKeywordSeparator, Query.FormatBoolean(IsBreakLine)}
            ' One timestamp serves the DateOfPasswordChange column, the in-memory property and the
            ' history row, so all three agree.
            Dim now As Double = Date.Now.ToOADate()
            If _newPassword IsNot Nothing Then
                columns &= ",UserPassword,DateOfPasswordChange"
                values.AddRange({Hash(_newPassword), now})
            End If
            ' A result of 0 is treated as failure: Id, the stored hash and the pending password
            ' stay as they were, so the caller can retry.
            Dim newId As Integer = EntityStore.SaveRow("AV_Users", "UserId", Id, columns, _LastException, values.ToArray())
            If newId = 0 Then Return False
            _Id = newId
            ' The hash is computed again from the pending password, which is then cleared so that
            ' a later Save leaves the password columns out.
            If _newPassword IsNot Nothing Then
                _PasswordHash = Hash(_newPassword)
                _DateOfPasswordChange = now
                _newPassword = Nothing
                ' The history row goes to AV_Users of the ReportDb database; its result is not
                ' checked, so Save still returns True when it fails.
                QueryFactory.GetQuery(AppSettings.GetInstance()(AppSettings.eKey.ReportDb)).Execute("INSERT INTO AV_Users(UserPassword,UserId,UpdateDate) VALUES(?,?,?)", PasswordHash, Id, now)
            End If
            Return True
        End Function

        Public Function Delete() As Boolean Implements IDbObject.Delete
            Return EntityStore.DeleteRows("AV_Users", "UserId=?", _LastException, Id)
        End Function

        ''' <summary>Gives the user a new authenticity token, saved at once.</summary>
        Public Sub GenerateNewAuthenticityToken()
            ' "N" gives 32 hex digits without hyphens; the token is written straight to the row
            ' rather than through Save, and for Id 0 the update matches no row.
            _AuthenticityToken = Guid.NewGuid().ToString("N")
            QueryFactory.GetQuery().Execute("UPDATE AV_Users SET AuthenticityToken=? WHERE UserId=?", AuthenticityToken, Id)
        End Sub

        ''' <summary>How many virtual (guest) accounts exist.</summary>
        Public Shared Function GetVirtualUserCount() As Integer
            ' Deleted accounts are left out of the count.
            Return EntityStore.Scalar("SELECT COUNT(*) FROM AV_Users WHERE IsVirtual<>0 AND isDeleted=0")
        End Function

        ''' <summary>The id of the user with that login, 0 when none.</summary>
        Public Shared Function FindByLogin(ByVal login As String) As Integer
            ' Nothing becomes "" before the query, and deleted users are skipped.
            Return EntityStore.Scalar("SELECT UserId FROM AV_Users WHERE UserLogin=? AND isDeleted=0", login & "")
        End Function

        ''' <summary>True when password is this user's.</summary>
        Public Function CheckPassword(ByVal password As String) As Boolean
            ' A user with Id 0 never matches, and the hashes are compared without regard to letter
            ' case.
            Return Id <> 0 AndAlso String.Equals(Hash(password), PasswordHash, StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

End Namespace
