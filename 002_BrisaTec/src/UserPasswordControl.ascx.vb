Imports System
Imports System.Data
Imports System.Web.UI.WebControls
Imports SyvonixUsers
Imports SyvonixSecurity
Imports SyvonixSecurity.PasswordPolicy
Imports SyvonixSecurity.Cryptography
Imports SyvonixDAL

''' <summary>
''' Handles password quality checks and password saves. Load resolves the user and right through
''' InitUser unless the host already passed a user. GetQuality and Save each write one small tagged
''' fragment and end the response, and Save runs a fixed chain of checks before storing the
''' password.
''' </summary>
Public Class UserPasswordControl
    Inherits System.Web.UI.UserControl

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_MyUser As User = Nothing
    Private m_MyRight As Right = Nothing
    Protected m_strPathToRoot As String = "../../../../"
    ''' <summary>
    ''' These tag names wrap the plain-text replies of GetQuality and Save.
    ''' </summary>
    Protected Const QUALITY_TAG As String = "quality"
    Protected Const SAVE_RESULT_TAG As String = "save"
    ''' <summary>
    ''' This is the PasswordQuality level required by the user's right, with its translated caption
    ''' in m_strMinStrength.
    ''' </summary>
    Protected m_nMinStrength As Integer = 0
    Protected m_strMinStrength As String = String.Empty
    ''' <summary>
    ''' This holds 0 for a rejected password, or 1 to 4 following the policy quality level;
    ''' InitPasswordQuality recomputes it on each call.
    ''' </summary>
    Private m_nPasswordQuality As Integer = 0

    ''' <summary>
    ''' When this is true, Save first requires the current password to match.
    ''' </summary>
    Protected m_isActualPassRequired As Boolean = False
    ''' <summary>Web app helper instance</summary>
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

#Region " Events "

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' When the host already called InitUser(User) before Load, the query string is not
        ' consulted.
        If IsNothing(m_MyUser) Then
            Me.InitUser()
        End If
    End Sub
#End Region

#Region "Properties"

    ''' <summary>
    ''' Get or Set the relative url path to the root of the application
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property RelUrlPathToRoot() As String
        Get
            Return m_strPathToRoot
        End Get
        Set(ByVal Value As String)
            m_strPathToRoot = Value
        End Set
    End Property

    Public Property IsActualPasswordRequired() As Boolean
        Get
            Return m_isActualPassRequired
        End Get
        Set(ByVal Value As Boolean)
            m_isActualPassRequired = Value
        End Set
    End Property

#End Region

#Region " Methods "

    Public Sub InitUser()
        ' With nUserId the target user is loaded by id; CType throws if the value is not numeric.
        If Request.QueryString("nUserId") <> String.Empty Then
            m_MyUser = New User(CType(Request.QueryString("nUserId"), Integer))
            'A given user's password is set without his current one only by an administrator or through his first-time-login link
            If Not Me.MaySetPasswordOfUser() Then Throw New HttpException(403, "Setting the password of this user needs the Administration right.")
            m_MyRight = New Right(m_MyUser.RightId)
        Else
            ' Without nUserId the signed-in user changes their own password, so the current
            ' password is always demanded.
            m_MyUser = SyvonixCommon.AppContext.GetUser
            m_MyRight = SyvonixCommon.AppContext.GetRight
            m_isActualPassRequired = True
        End If
        Me.InitUserInfo()
    End Sub

    ''' <summary>
    ''' This overload leaves m_isActualPassRequired unchanged, so the host's
    ''' IsActualPasswordRequired setting decides.
    ''' </summary>
    Public Sub InitUser(ByVal MyUser As User)
        m_MyUser = MyUser
        m_MyRight = New Right(m_MyUser.RightId)
        InitUserInfo()
    End Sub

    Private Sub InitUserInfo()
        ' Levels 0 and 1 share the Weak caption, and any level outside 0 to 4 leaves the caption
        ' empty.
        m_nMinStrength = CType(m_MyRight.Authentication.Item("PasswordQuality").Level, Integer)
        Select Case m_nMinStrength
            Case 0, 1
                m_strMinStrength = m_MyTranslation.Item("lblWeak")
            Case 2
                m_strMinStrength = m_MyTranslation.Item("lblMediocre")
            Case 3
                m_strMinStrength = m_MyTranslation.Item("lblGood")
            Case 4
                m_strMinStrength = m_MyTranslation.Item("lblGreat")
        End Select
    End Sub

    ''' <summary>
    ''' True when the signed-in user holds the Administration right that Global.asax asks of the administration pages,
    ''' or when the request carries the user's first-time-login link (AccountActivation.aspx, before any sign-in)
    ''' still valid as Authentificate.aspx checks it: the password is unchanged since the link's date.
    ''' </summary>
    Private Function MaySetPasswordOfUser() As Boolean
        Dim MyRight As Right = SyvonixCommon.AppContext.GetRight
        If Not IsNothing(MyRight) AndAlso MyRight.Administration("Administration").Visible Then Return True
        ' The FTL parameter is decrypted and split on semicolons: field 0 must equal the user's
        ' id, and field 1, read as a number, must be greater than DateOfPasswordChange.
        Dim Crypto As New CryptographyEngine(CryptographyEngine.AlgorithmType.Triples)
        Dim LinkParams() As String = Crypto.Decrypt(Request.QueryString("FTL"), Crypto.Encrypt("FTL_KEY_PLACEHOLDER", "CRYPTO_KEY_PLACEHOLDER")).Split(";"c)
        Return LinkParams.Length > 1 AndAlso LinkParams(0) = CStr(m_MyUser.Id) AndAlso m_MyUser.DateOfPasswordChange < Converter.ToDouble(LinkParams(1))
    End Function

    ''' <summary>
    ''' Writes the quality of the new request parameter, for example
    ''' &lt;quality&gt;3&lt;/quality&gt;, then ends the response.
    ''' </summary>
    Public Sub GetQuality()
        Me.InitPasswordQuality()
        Response.Write("<" & QUALITY_TAG & ">" & m_nPasswordQuality & "</" & QUALITY_TAG & ">")
        Response.End()
    End Sub

    ''' <summary>
    ''' Check if the password is malicious or not
    ''' </summary>
    ''' <param name="Password"></param>
    ''' <returns></returns>
    ''' <remarks>The 'supportVersion' password is reserved</remarks>
    Private Function IsDangerousPassword(ByVal Password As String) As Boolean
        Dim CleanPassword As String = SyvonixSecurity.XSS.RequestCleaner.Clean(Password)
        ' Any difference after cleaning means the password held content that the cleaner removes,
        ' so it counts as dangerous.
        If Password <> CleanPassword Then
            Return True
        End If
        If Password = "supportVersion" Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Sub InitPasswordQuality()
        ' A dangerous password scores 0, so it falls below any required level above 0.
        If Me.IsDangerousPassword(Request.Params("new")) Then
            m_nPasswordQuality = 0
            Exit Sub
        End If

        ' Policy levels map from e_Lowest to 1 through e_High to 4; any other level leaves the
        ' previous value in place.
        Select Case PasswordPolicy.GetQualityLevel(Request.Params("new"))
            Case eQualityLevel.e_Lowest
                m_nPasswordQuality = 1
            Case eQualityLevel.e_Low
                m_nPasswordQuality = 2
            Case eQualityLevel.e_Medium
                m_nPasswordQuality = 3
            Case eQualityLevel.e_High
                m_nPasswordQuality = 4
        End Select
    End Sub

    ''' <summary>
    ''' Save the password of the user
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Save()
        ' The checks run in order: dangerous content, current password, recent history, then
        ' strength. The first failure writes its message inside a save element and ends the
        ' response, which in ASP.NET normally stops the request by throwing ThreadAbortException.
        If IsDangerousPassword(Request.Params("new")) Then
            Response.Write("<" & SAVE_RESULT_TAG & ">" & m_MyTranslation.Item("MsgNotAllowedPassword") & "</" & SAVE_RESULT_TAG & ">")
            Response.End()
            Exit Sub
        End If

        If Not Me.IsActualPassMatch Then
            Response.Write("<" & SAVE_RESULT_TAG & ">" & m_MyTranslation.Item("MsgBadPassword") & "</" & SAVE_RESULT_TAG & ">")
            Response.End()
            Exit Sub
        End If

        If Me.IsOnHistory Then
            Response.Write("<" & SAVE_RESULT_TAG & ">" & m_MyTranslation.Item("MsgPasswordPreviouslyUsed") & "</" & SAVE_RESULT_TAG & ">")
            Response.End()
            Exit Sub
        End If

        If Not Me.IsStrong Then
            ' The message template receives the caption of the minimum strength, for example Good
            ' when the right requires level 3.
            Response.Write("<" & SAVE_RESULT_TAG & ">" & String.Format(m_MyTranslation.Item("MsgBadPasswordQuality"), m_strMinStrength) & "</" & SAVE_RESULT_TAG & ">")
            Response.End()
            Exit Sub
        End If

        m_MyUser.Password = Request.Params("new")

        ' On a failed save, the user's LastException is logged when present, and the reply then
        ' carries only the message of a generic unknown error.
        If Not m_MyUser.Save Then
            Dim clsErr As csError = Nothing
            If Not IsNothing(m_MyUser.LastException) Then
                clsErr = New csError(m_MyUser.LastException, "BrisaTec.UserPassword.save()", "Try to change the password of user", "", csError.eCustomError.e_No_Error)
                clsErr.TreatError(csLog.eType.Errors)
            End If
            clsErr = New csError(csError.eCustomError.eUNKNOWN, "", "")
            Response.Write("<" & SAVE_RESULT_TAG & ">" & clsErr.Message & "</" & SAVE_RESULT_TAG & ">")
            Response.End()
            Exit Sub
        End If

        ' Success is an empty save element, while every failure carries message text inside it.
        Response.Write("<" & SAVE_RESULT_TAG & "/>")
        Response.End()
    End Sub

    ''' <summary>
    ''' Returns True when the MD5Cng hash of the new password equals one of the user's password
    ''' values that the reporting database orders first by latest UpdateDate. It returns False,
    ''' letting Save continue, when the connection or reader cannot be obtained.
    ''' </summary>
    Private Function IsOnHistory() As Boolean
        Dim HistorySql As String = "SELECT TOP 3 UserPassword, UserId, Max(UpdateDate) AS MaxOfUpdateDate" _
            & " FROM AV_Users GROUP BY UserPassword, UserId HAVING UserId=" & m_MyUser.Id _
            & " ORDER BY Max(UpdateDate) DESC;"
        ' The history is read from the database named by the ReportDb application setting, not
        ' from the default connection.
        Dim ReportingQuery As Query = QueryFactory.GetQuery(SyvonixCommon.AppSettings.GetInstance()(SyvonixCommon.AppSettings.eKey.ReportDb).ToString)
        If IsNothing(ReportingQuery) Then
            SyvonixLogs.LogEvent.AddEvent(SyvonixLogs.LogEvent.eType.e_ErrorException, "Cannot initiate the BrisaTecReport database connection", "Cannot initiate the BrisaTecReport database connection", "UserPasswordControl.IsOnHistory()")
            Return False
        End If
        Dim ReportingReader As IDataReader = ReportingQuery.GetReader(HistorySql)

        If IsNothing(ReportingReader) Then
            SyvonixLogs.LogEvent.AddEvent(SyvonixLogs.LogEvent.eType.e_ErrorException, "Database reader is null", "Database reader is null", "UserPasswordControl.IsOnHistory()")
            Return False
        End If

        ' Hash the current password to compare it to the previously-used password list
        Dim crypto As New CryptographyEngine(CryptographyEngine.AlgorithmType.eMD5Cng)
        ' The new password is hashed with the same MD5Cng engine that IsActualPassMatch uses, so
        ' the stored values can be compared as strings.
        Dim CurrentHash As String = crypto.Encrypt(Request.Params("new"))

        While ReportingReader.Read()
            If Not IsNothing(ReportingReader("UserPassword")) And ReportingReader("UserPassword") = CurrentHash Then
                ReportingReader.Close()
                Return True
            End If
        End While
        ReportingReader.Close()
        Return False
    End Function

    ''' <summary>
    ''' Recomputes the quality and compares it with the right's required level; for example, quality
    ''' 2 against level 3 returns False.
    ''' </summary>
    Private Function IsStrong() As Boolean
        Call Me.InitPasswordQuality()
        If m_nPasswordQuality >= CInt(m_MyRight.Authentication.Item("PasswordQuality").Level) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Control if the Actual password of the user is the right one
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsActualPassMatch() As Boolean
        ' When the current password is not required, for example for an administrator or a
        ' first-time-login link, this check always passes.
        If Not m_isActualPassRequired Then
            Return True
        End If

        Dim ActualPass As String = Request.Params("actual")
        Dim Crypto As New CryptographyEngine(CryptographyEngine.AlgorithmType.eMD5Cng)
        ActualPass = Crypto.Encrypt(ActualPass)

        ' The current password is hashed and looked up together with the user's id, and a match
        ' exists exactly when the reader returns a row.
        Dim sql As String = "SELECT UserId FROM AV_Users WHERE UserPassword='" & Query.FormatString(ActualPass) & "' AND UserId=" & m_MyUser.Id
        Dim Reader As IDataReader = QueryFactory.GetQuery.GetReader(sql)
        Dim isMatch As Boolean = Reader.Read
        Reader.Close()

        Return isMatch
    End Function

#End Region

End Class
