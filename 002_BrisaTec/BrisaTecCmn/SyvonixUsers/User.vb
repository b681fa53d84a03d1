Imports SyvonixCommon
Imports SyvonixDAL

Namespace SyvonixUsers

    ''' <summary>A user of AV_Users.</summary>
    Public Class User

        Public ReadOnly Property Id As Integer
        Public Property Name As String = ""
        Public Property Email As String = ""
        Public Property Login As String = ""
        Public Property LanguageId As Integer
        Public ReadOnly Property RightId As Integer
        Public ReadOnly Property GroupId As Integer
        Public ReadOnly Property DateOfPasswordChange As Double
        Public ReadOnly Property LastException As Exception
        Friend ReadOnly Property PasswordHash As String = ""

        Public Sub New(ByVal userId As Integer)
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT * FROM AV_Users WHERE UserId=?", userId)
            If reader Is Nothing Then Return
            If reader.Read() Then
                _Id = userId
                Name = reader("UserName") & ""
                Email = reader("Email") & ""
                Login = reader("UserLogin") & ""
                LanguageId = Converter.ToInt(reader("LanguageId"))
                _RightId = Converter.ToInt(reader("RightId"))
                _GroupId = Converter.ToInt(reader("GroupId"))
                _DateOfPasswordChange = Converter.ToDouble(reader("DateOfPasswordChange"))
                _PasswordHash = reader("UserPassword") & ""
            End If
            reader.Close()
        End Sub

        ''' <summary>The id of the user with that login, 0 when none.</summary>
        Public Shared Function FindByLogin(ByVal login As String) As Integer
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT UserId FROM AV_Users WHERE UserLogin=?", login & "")
            If reader Is Nothing Then Return 0
            Dim id As Integer = If(reader.Read(), Converter.ToInt(reader("UserId")), 0)
            reader.Close()
            Return id
        End Function

        ''' <summary>True when password is this user's.</summary>
        Public Function CheckPassword(ByVal password As String) As Boolean
            Dim engine As New SyvonixSecurity.Cryptography.CryptographyEngine(SyvonixSecurity.Cryptography.CryptographyEngine.AlgorithmType.eMD5Cng)
            Return Id <> 0 AndAlso String.Equals(engine.Encrypt(password), PasswordHash, StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

End Namespace
