' Runs the sign-in page. Each load first discards cookies from earlier sign-ins, restores the
' remembered login and language, and picks the interface language. It then checks the
' configuration and database before any sign-in is tried. Sign-in is tried in order: the Active
' Directory identity, then a session id (s) or connection key (sso) from the URL, then posted
' login and password. The first success jumps to the end of Page_Load. Otherwise the old server
' session is cleared, and the action parameter chooses between a language change, a password or
' first-time-login attempt, and a lock check. The OnConnection handler then rewrites or expires
' the remember-me cookie.
Imports System.Web
Imports System.Globalization
Imports SyvonixCommon
Imports SyvonixDAL
Imports SyvonixUsers
Imports SyvonixLogs
Imports SyvonixExchange
Imports SyvonixSecurity.Cryptography
Imports Syvonix.Common

Public Class Authentificate
    Inherits System.Web.UI.Page

    Protected WithEvents Authentificate As System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Parsed from the "action" request parameter. Without that parameter the page stays on None,
    ''' which is the normal sign-in path.
    ''' </summary>
    Private Enum eAction
        None = 0
        ChangeLanguage = 1
        CheckAccount
    End Enum

    ''' <summary>
    ''' This key encrypts the login kept in the RememberUser cookie. It is also the key used to
    ''' derive the key for first-time-login links, so changing it makes existing cookies and links
    ''' unreadable.
    ''' </summary>
    Private Const CRYPTO_KEY1 As String = "CRYPTO_KEY_PLACEHOLDER"
    Private Const FTL_CRYPTO_KEY As String = "FTL_KEY_PLACEHOLDER"

    Private m_nAction As eAction = eAction.None
    ''' <summary>
    ''' The error text shown on the page. isApplicationAvailable, IsDatabaseCompatible and InitUser
    ''' each overwrite it.
    ''' </summary>
    Protected m_strErrorMessage As String = String.Empty
    ''' <summary>
    ''' Holds a JavaScript alert statement that CheckFirstTimeLogin sets when a first-time-login
    ''' link is invalid or expired.
    ''' </summary>
    Protected m_strLoad As String = String.Empty
    ''' <summary>
    ''' Built when the page object is created, so the end year is always the server's current year.
    ''' </summary>
    Protected m_strCop As String = String.Format("Copyright &#169; 1994-{0} Syvonix &nbsp;", Date.Now.Year)
    Protected m_strUrlOfCompany As String = String.Empty
    Protected m_strLogin As String = String.Empty
    Protected m_strIsRemember As String = String.Empty
    Protected m_strIsEnable As String = String.Empty
    Protected m_strLanguageList As String = String.Empty
    Protected m_strLanguageRightToLeft As String = "false"
    ''' <summary>
    ''' Stays Nothing until isApplicationAvailable assigns the singleton. Any code reading settings
    ''' must run after that call.
    ''' </summary>
    Private AppSettings As AppSettings = Nothing
    Private m_nLanguageId As Integer = 0
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Declared WithEvents so the OnConnection handler below is attached as soon as the object is
    ''' assigned in Page_Load.
    ''' </summary>
    Private WithEvents m_UserConnection As UserConnection
    Protected m_MyTranslation As Translation = Nothing
    Private m_arrLGs As ILanguageCollection = Nothing
    Private m_isSSOConnection As Boolean = False

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Page.EnableViewState = False

        ' Implicit conversion of the parameter text to the enum, for example "2" selects
        ' CheckAccount.
        If Request.Params("action") <> String.Empty Then m_nAction = Request.Params("action")
        RemoveCookie("UsrCook")
        Response.Cookies.Remove("UsrCook")
        RemoveCookie("SryCook")
        Response.Cookies.Remove("SryCook")
        RemoveCookie("__AntiCsrfToken")
        Response.Cookies.Remove("__AntiCsrfToken")

        ' The same names are also dropped from the incoming request, so later code in this request
        ' cannot read the old values.
        Request.Cookies.Remove("UsrCook")
        Request.Cookies.Remove("SryCook")
        Request.Cookies.Remove("__AntiCsrfToken")

        Dim objCrypto As CryptographyEngine
        Dim strLangId As String

        ' A non-empty decrypted login adds the " checked" attribute so the remember box starts
        ' ticked. The stored language id becomes the starting language.
        If (Not IsNothing(Request.Cookies.Item("RememberUser"))) Then
            objCrypto = New CryptographyEngine(CryptographyEngine.AlgorithmType.Rijndael)
            m_strLogin = objCrypto.Decrypt(Request.Cookies.Item("RememberUser").Item("Login"), CRYPTO_KEY1)
            If m_strLogin <> String.Empty Then m_strIsRemember = " checked"

            strLangId = Request.Cookies.Item("RememberUser").Item("Language")
            m_nLanguageId = strLangId
        End If

        ' Must run before isApplicationAvailable, because the translation it loads is handed to
        ' UserConnection.
        LoadLanguageAndTranslation()

        If Me.isApplicationAvailable() Then

            m_UserConnection = New UserConnection("Pages/MainMenu.aspx", m_MyTranslation, String.Empty)

            ' Active Directory is tried only on a first GET without a "quit" parameter. A failed
            ' attempt falls through to the URL keys and then the password.
            If (Converter.ToBoolean(AppSettings.Item(AppSettings.eKey.LAUTH_ActiveDirectory)) And Not IsPostBack And Request("quit") = String.Empty) Then
                If Not m_UserConnection.ConnectWithActiveDirectory(Me.Page.User) Then
                    ' n'a pas trouvé de compte
                    ' Autant d'authentification qu'on a de clés
                    ' On essaie donc de se connecter avec les clés données depuis l'URL dans l'ordre (s)(ssoset)(login/password)
                Else
                    ' Il s'est connecté
                    ' On arrete donc ici et on le laisse atterrir sur less question
                    GoTo EndLoading
                End If
            End If

            ' When both are present, "s" wins and is checked as a SessionId. "sso" is used as a
            ' ConnectionKey only when "s" is empty. "sry" is passed along as the token, and "f"
            ' requests a forced logout, with unparsable values treated as False.
            If (Request.Params("s") <> String.Empty Or Request.Params("sso") <> String.Empty) And Not IsPostBack Then
                ' Set to false by default this variable
                Dim strSession As String = Request.Params("s")
                Dim strSSO As String = Request.Params("sso")
                Dim bForceLogout = False

                If Not Request.Params("f") = String.Empty Then
                    Try
                        bForceLogout = Converter.ToBoolean(Request.Params("f"))
                    Catch ex As Exception
                        bForceLogout = False
                    End Try
                End If

                Dim csryToken As String = Request.Params("sry")
                Dim keyToCheck As String = strSession
                Dim connectionType As UserConnection.ConnectionType = UserConnection.ConnectionType.SessionId


                If (strSession = String.Empty And strSSO <> String.Empty) Then
                    connectionType = UserConnection.ConnectionType.ConnectionKey
                    keyToCheck = strSSO
                End If

                Dim isConnected As Boolean = m_UserConnection.Connect(connectionType, keyToCheck, bForceLogout, csryToken)

                If isConnected Then
                    GoTo EndLoading
                End If
            End If

            ' Reached only when no automatic connection succeeded. The previous server session is
            ' dropped before any new attempt.
            CleanSessionAndCookies()

            Select Case (m_nAction)
                Case eAction.ChangeLanguage
                    ' Do nothing here, see at the end of this method
                    GoTo EndLoading
                Case eAction.None

                    ' Both branches do the same thing, so a password is accepted from a GET query
                    ' string as well as from a post.
                    If (Request.Params("Password") <> String.Empty And Not IsPostBack) Then
                        InitUser(Request.Params("Login"), Request.Params("Password"))
                        Exit Select
                    End If

                    If (Request.Params("Password") <> String.Empty And IsPostBack) Then
                        InitUser(Request.Params("Login"), Request.Params("Password"))
                        Exit Select
                    End If

                    CheckFirstTimeLogin()
                ' A lightweight check that answers with a tiny XML body. "<r>1</r>" means the
                ' account is locked, and "<r>0</r>" covers every other case, including a
                ' successful check. Response.End stops the rest of the page.
                Case eAction.CheckAccount
                    ' Call the client session of user to check lock
                    Dim clientSess As ISessionCom = SessionComFactory.GetClientSession()
                    Dim strResult As String = "<r>0</r>"

                    If clientSess.CanConnectUser(Request.Params("Login"), Request.Params("Password")) = False Then
                        If clientSess.ExceptionNumber = Errors.eErrorCode.Role_UserLocked Then
                            strResult = "<r>1</r>"
                        End If
                    End If

                    Response.Clear()
                    Response.Write(strResult)
                    Response.End()

            End Select
        End If
' The successful Active Directory, session and SSO paths and the language change all land here,
' skipping the cleanup and the action handling.
EndLoading:
    End Sub

    ''' <summary>
    ''' Replaces the cookie with an empty value that expired a day ago, so the browser deletes it.
    ''' The Secure flag follows the current connection.
    ''' </summary>
    Private Sub RemoveCookie(cookieKey As String)
        Dim tempCookie As New HttpCookie(cookieKey, "")
        tempCookie.Expires = DateTime.Now.AddDays(-1)
        tempCookie.Secure = Request.IsSecureConnection
        Response.SetCookie(tempCookie)
    End Sub

#Region "Loading"
    ''' <summary>
    ''' Order of precedence: the id from the cookie, then the browser locale (only if still 0), then
    ''' "nLang" when the action is ChangeLanguage. pteNone becomes eng_uk and pteAll becomes fra_fr.
    ''' </summary>
    Private Sub LoadLanguageAndTranslation()
        m_arrLGs = LanguageFactory.GetLanguageCollection()
        If m_nLanguageId = 0 Then
            m_nLanguageId = getLanguageLocale()
        End If
        If m_nAction = eAction.ChangeLanguage And Request.Params("nLang") <> String.Empty Then
            m_nLanguageId = Request.Params("nLang")
        End If

        'in case a languageid is not in the collection : load the default language (english)
        If m_nLanguageId = eLanguageId.pteNone Then
            m_nLanguageId = eLanguageId.eng_uk
        End If

        If m_nLanguageId = eLanguageId.pteAll Then
            m_nLanguageId = eLanguageId.fra_fr
        End If

        ' Rewrites RememberUser on every load, so the 30-day expiry restarts each time the page is
        ' shown.
        SaveUserInCookie(m_strLogin)

        'fill the syslanguages
        Dim dbObject As IDbObject
        Dim bFoundLanguage As Boolean = False

        For Each dbObject In m_arrLGs
            ' Builds the language drop-down markup, marking as selected the option whose id equals
            ' the current id.
            m_strLanguageList &= csFormatting.GetSelectOption(dbObject.Id, dbObject.Name, dbObject.Id = m_nLanguageId, "")
            If dbObject.Id = m_nLanguageId Then
                bFoundLanguage = True
            End If
        Next
        'if languagecode doesn't exists load default language
        If bFoundLanguage = False Or m_nLanguageId < 999 Then
            m_nLanguageId = eLanguageId.eng_uk
        End If

        m_MyTranslation = AppContext.GetTranslation(m_nLanguageId)

        ' The <BODY> tag is set (by the page) with:
        m_strLanguageRightToLeft = "false"
        Dim lg As ILanguage = LanguageFactory.GetLanguage(m_nLanguageId)

        m_strLanguageRightToLeft = lg.IsRightToLeft.ToString().ToLower() ' MUST be lowercase for Chrome
    End Sub

    Private Function getLanguageLocale() As Integer
        ' This local shadows the page's Request property but refers to the same current request.
        Dim Request As HttpRequest = HttpContext.Current.Request
        Dim nLCID As Integer = 0

        If Not IsNothing(Request.UserLanguages) AndAlso Request.UserLanguages.Length > 0 Then
            ' Only the first Accept-Language entry is used. A bare code such as "fr" becomes
            ' "FR-FR" so that CultureInfo gets a region. An unknown culture is swallowed and
            ' returns 0, which lets the later defaults apply.
            Dim sLanguageCode As String = Request.UserLanguages(0).ToUpper()
            If (sLanguageCode.IndexOf("-") = -1) Then
                sLanguageCode = sLanguageCode & "-" & sLanguageCode
            End If

            Try
                Dim _CultureInfo As CultureInfo = New CultureInfo(sLanguageCode)
                If Not IsNothing(_CultureInfo) Then
                    nLCID = _CultureInfo.LCID
                End If
            Catch
            End Try
        End If

        Return nLCID
    End Function

#End Region

#Region "First Time Login"

    ''' <summary>
    ''' A missing FTL parameter is the normal case and returns silently.
    ''' </summary>
    Private Sub CheckFirstTimeLogin()
        If Request.QueryString("FTL") = String.Empty Then
            Return
        End If
        Dim errInvalidLink = "alert(""" & m_MyTranslation("MsgInvalidLink") & """);"
        Dim errExpiredLink As String = "alert(""" & m_MyTranslation("MsgExpiredLink") & """);"

        Dim strUrlEncrypted As String = Request.QueryString("FTL")
        Dim cryp = New CryptographyEngine(CryptographyEngine.AlgorithmType.Triples)
        ' The decryption key is not stored. It is the result of encrypting one constant with the
        ' other using the same engine, so the side that generates the link must derive it the same
        ' way.
        Dim pwdCrypted As String = cryp.Encrypt(FTL_CRYPTO_KEY, CRYPTO_KEY1)
        Dim pwdDecrypted As String = cryp.Decrypt(strUrlEncrypted, pwdCrypted)

        If pwdDecrypted = String.Empty Then
            m_strLoad = errInvalidLink
            Return
        End If

        ' The decrypted text is "userId;generationDate", with the date as an OLE Automation
        ' number. For example, "7;45000.5" loads user 7 and compares 45000.5 with the user's
        ' password-change date.
        Dim params() As String = pwdDecrypted.Split(";")
        Dim userId As Integer = params(0)
        Dim objUser As User = New User(userId)

        'VERIFY IF THE LINK IS VALID
        If CInt(AppSettings.Item(AppSettings.eKey.LAUTH_FirstTimeLoginValidity)) <> -1 Then
            Dim genDate As DateTime = DateTime.FromOADate(Converter.ToDouble(params(1)))

            If DateDiff(DateInterval.Day, DateTime.Now, genDate) > CInt(AppSettings.Item(AppSettings.eKey.LAUTH_FirstTimeLoginValidity)) Then
                m_strLoad = errExpiredLink
                Return
            End If
        End If

        Dim strLoadingVal As String = errInvalidLink

        If Not IsNothing(objUser) Then
            ' The link works only while the password has not changed since the link was generated.
            ' After activation sets a password, the same link shows the expired message.
            If objUser.DateOfPasswordChange < Converter.ToDouble(params(1)) Then
                ' user connected
                strUrlEncrypted = csFormatting.UrlEncode(strUrlEncrypted)
                ' The original encrypted value is passed on, URL-encoded, for the activation page
                ' to decode again.
                Response.Redirect("Pages/AccountActivation.aspx?FTL=" & strUrlEncrypted)
                Response.End()
                Return
            End If

            strLoadingVal = errExpiredLink
        End If

        ' Show the expired or invalid link message
        m_strLoad = strLoadingVal

    End Sub

#End Region

#Region "Connection methods"


    Private Function isApplicationAvailable() As Boolean
        Dim strConfigFilePath As String = AppSettings.GetSyvonixConfigPath()

        ' A missing configuration file stops the page before the settings singleton is touched.
        If strConfigFilePath.Length = 0 OrElse Not isFileExists(strConfigFilePath) Then
            m_strErrorMessage = "The configuration file was not found!"
            Return False
        End If

        AppSettings = AppSettings.GetInstance()

        AppSettings.Reload()
        m_strUrlOfCompany = AppSettings.Item(AppSettings.eKey.GENERAL_UrlOfCompany)
        If (m_strUrlOfCompany Is Nothing) Then m_strUrlOfCompany = ""

        'Asap_ConnectionType was true ==> Asap connection type is "Database" in the web.config file
        '    => isApplicationAvailable = False => redirect => quit
        If (Converter.ToBoolean(AppSettings.Item(AppSettings.eKey.LAUTH_AccountManagement))) Or (Not Converter.ToBoolean(AppSettings.Item(AppSettings.eKey.ASAP_UseDatabase))) Then
            Response.Redirect("ApplicationUnavailable.htm")
            Return False
        End If

        Dim Query As Query = QueryFactory.GetQuery()

        ' A query object that already carries an exception means the database cannot be reached.
        ' Its message is shown and the session is cleared.
        If Not IsNothing(Query.LastException) Then
            m_strErrorMessage = Query.LastException.Message
            Session.Clear()
            Return False
        End If

        Return True

    End Function

    Private Sub InitUser(strLogin As String, strPassword As String)

        ' Password sign-in is refused while the database schema is older than the services.
        ' IsDatabaseCompatible has already filled in the error text in that case.
        If (Not Me.IsDatabaseCompatible()) Then Return

        ' force=1 is passed to Connect as its third argument.
        Dim isForced As Boolean = (Request.Params("force") = "1")

        If (Not m_UserConnection.Connect(strLogin, strPassword, isForced)) Then
            If Not IsNothing(m_UserConnection.LastException) Then
                m_strErrorMessage = m_UserConnection.LastException.Message
            End If
        End If
    End Sub

    Private Sub m_UserConnection_OnConnection(sender As Object, e As EventArgs) Handles m_UserConnection.OnConnection
        If Not m_isSSOConnection Then
            ' A present isRemember value stores the posted login. Otherwise an already-expired
            ' RememberUser cookie replaces the one written during language loading.
            If (Not Request.Params("isRemember") = String.Empty) Then
                SaveUserInCookie(Request.Params("Login"))
            Else
                Dim cookie = New HttpCookie("RememberUser")
                cookie.Expires = DateTime.Now.AddDays(-1)
                cookie.Secure = Request.IsSecureConnection
                Response.Cookies.Add(cookie)
            End If
        End If
    End Sub

    Private Function IsDatabaseCompatible() As Boolean
        m_strErrorMessage = String.Empty
        Dim appVersion As System.Version = Nothing

        Dim strVersion As String = String.Empty
        Dim strQuery As String


        Dim objQuery As Query = QueryFactory.GetQuery()
        strQuery = "Select * from AV_DatabaseVersion"

        ' Only the first row of the version table is read. No row means a format error, and no
        ' reader means the version cannot be read.
        Dim dr As IDataReader = objQuery.GetReader(strQuery)

        If Not IsNothing(dr) Then
            If (dr.Read()) Then
                appVersion = New Version(dr("Version") & "")
                Dim dateUpdate As Double = dr("DateLastModified")
            Else
                m_strErrorMessage = "The format of database is incorrect."
            End If

            dr.Close()
        Else
            m_strErrorMessage = "Cannot obtain the version of database."
        End If


        If (m_strErrorMessage <> String.Empty) Then Return False


        Dim servicesVersion = AppContext.ApplicationVersion

        If (appVersion.CompareTo(servicesVersion) >= 0) Then Return True

        Dim bMajorVersionIsDifferent As Boolean = appVersion.Major <> servicesVersion.Major
        Dim bMinorVersionIsDifferent As Boolean = appVersion.Minor <> servicesVersion.Minor
        Dim bBuildVersionIsDifferent As Boolean = appVersion.Build <> servicesVersion.Build
        ' Do not check revision version : even if the service is higher revision, as the DB works, we continue

        If bMajorVersionIsDifferent Or _
           bMinorVersionIsDifferent Or _
           bBuildVersionIsDifferent Then
            ' All versions are NOT compatible with this DATABASE : STOP
            m_strErrorMessage = "The database is not up to date."
            Return False
        End If

        ' Ici nous avons une version identique, mais une révision des services supérieure au DB
        If appVersion.Revision < servicesVersion.Revision Then
            ' Then update version
            strQuery = "Update AV_DatabaseVersion set Version='" & servicesVersion.ToString() & "',DateOfUpdate=" & Date.Now.ToOADate.ToString.Replace(",", ".")
            objQuery.Execute(strQuery)
            strQuery = "Update AV_Servers set Version='" & servicesVersion.ToString() & "',DateOfUpdate=" & Date.Now.ToOADate.ToString.Replace(",", ".") & " WHERE ServerName='" & Query.FormatString(MachineInfo.GetName()) & "'"
            objQuery.Execute(strQuery)

            ' Reload settings
            AppSettings.Reload()

            ' Reload services settings
            RemoteFactory.GetRemoteCall(eRemoteService.SyvonixServices).Call("ReloadSettings")

        End If

        Return True
    End Function

    Private Sub CleanSessionAndCookies()
        ' Without a session id, only the ASP.NET session is cleared. Otherwise the session is also
        ' removed from the client session service and from AppContext, and the SessionId cookie is
        ' expired.
        Dim strSessionId = AppContext.GetSessionId()

        If strSessionId = String.Empty Then
            Session.Clear()
            Return
        End If


        Dim clt = SessionComFactory.GetClientSession()

        clt.RemoveSession(strSessionId)
        AppContext.RemoveSession(strSessionId)
        Session.Clear()
        RemoveCookie("SessionId")
    End Sub

    ''' <summary>
    ''' An empty login writes a cookie that holds only the language. The cookie lasts 30 days and is
    ''' marked Secure only on HTTPS requests.
    ''' </summary>
    Private Sub SaveUserInCookie(Login As String)
        Dim cookieUser = New HttpCookie("RememberUser")
        If Login <> String.Empty Then
            Dim cryp = New CryptographyEngine(CryptographyEngine.AlgorithmType.Rijndael)
            cookieUser.Item("Login") = cryp.Encrypt(Login, CRYPTO_KEY1)
        End If
        cookieUser.Item("Language") = m_nLanguageId
        cookieUser.Expires = DateTime.Now.AddDays(30)
        cookieUser.Secure = Request.IsSecureConnection
        Response.Cookies.Add(cookieUser)
    End Sub

#End Region

End Class
