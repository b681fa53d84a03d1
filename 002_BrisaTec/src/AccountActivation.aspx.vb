Imports SyvonixCommon

Imports SyvonixSecurity.Cryptography
Imports System
Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Xml

''' <summary>
''' The page is reached through a link whose FTL query value is an encrypted, semicolon-separated
''' parameter list, with the user id as its first field.
''' </summary>
Public Class AccountActivation
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected m_isDisableEULA As Boolean = True
    Protected m_strLicenceAgreement As String = String.Empty
    Protected m_strErrorMessage As String = String.Empty

    Private m_MyUser As SyvonixUsers.User = Nothing

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        UserInfo.RelUrlPathToRoot = "../"

        Dim sCipheredParameters As String = Request.QueryString.Item("FTL")
        Dim oCrypto As New CryptographyEngine(CryptographyEngine.AlgorithmType.Triples)
        ' The decryption key is itself derived by encrypting one constant with another through the
        ' same Triples engine. Both constants must therefore match the ones used when the link was
        ' built.
        Dim sKey As String = oCrypto.Encrypt("FTL_KEY_PLACEHOLDER", "CRYPTO_KEY_PLACEHOLDER")
        ' Only the first field is used. A non-numeric value there makes CInt throw an
        ' InvalidCastException.
        Dim sParameters() As String = oCrypto.Decrypt(sCipheredParameters, sKey).Split(";"c)
        Dim iUserId As Integer = CInt(sParameters(0))

        ' The user is loaded from that id and handed to the UserInfo control before any post is
        ' handled.
        m_MyUser = New SyvonixUsers.User(iUserId)
        UserInfo.User = m_MyUser

        ' The link stands for a sign-in: its visitor gets the anti-forgery token that his posts (password, activation) carry.
        If Request.Cookies(WebAppHelper.CSRF_NAME) Is Nothing OrElse Request.Cookies(WebAppHelper.CSRF_NAME).Value = "" Then
            Dim oToken As New HttpCookie(WebAppHelper.CSRF_NAME, Guid.NewGuid().ToString("N"))
            Response.Cookies.Set(oToken)
            ' Setting the cookie on the request as well lets code later in this same request see
            ' the token before the browser sends it back.
            Request.Cookies.Set(oToken)
        End If

        ' The agreement checkbox arrives only with the form post. If saving succeeds, Connect
        ' signs the user in and the rest of the page setup is skipped. If it fails, the form is
        ' rebuilt with m_strErrorMessage set.
        If Request.Params("chkAgreement") <> String.Empty Then
            If SaveUser() Then
                Connect()
                Exit Sub
            End If
        End If

        ' Activation sets a first password inside the form, so the current password is not asked
        ' for.
        UserInfo.IsActualPasswordRequired = False
        UserInfo.PasswordMode = UserAccountControl.ePasswordMode.InForm

        Dim oAVRight As New SyvonixUsers.Right(m_MyUser.RightId)

        ' The EULA is shown unless the DisableEulaOnActivation authentication item of the user's
        ' right is visible.
        m_isDisableEULA = oAVRight.Authentication.Item("DisableEulaOnActivation").Visible

        If Not m_isDisableEULA Then
            LoadLicenceAgreement()
        End If
    End Sub

    ''' <summary>
    ''' Reads LicenseAgreement.xml from the application path. Each child of the root element that
    ''' carries an lg attribute holds the agreement text for that language id. Id 1036 is chosen for
    ''' a French interface and 2057 for any other.
    ''' </summary>
    Private Sub LoadLicenceAgreement()
        Dim sLicenseAgreementFile As String = String.Concat(AppContext.ApplicationPath, "LicenseAgreement.xml")
        If System.IO.File.Exists(sLicenseAgreementFile) Then
            Dim oXMLDoc As New XmlDocument
            ' With no resolver, the parser does not fetch external entities or DTDs while loading
            ' the file.
            oXMLDoc.XmlResolver = Nothing
            oXMLDoc.Load(sLicenseAgreementFile)
            Dim sDefaultLicenceAgreement As String = String.Empty
            Dim nLanguageIdx As Integer = 0
            Dim nLanguageId As Integer = 2057 'English	
            If (m_MyTranslation.LanguageId = 1036) Then
                nLanguageId = 1036 'French	
            End If

            ' A later node with the same lg value overwrites an earlier one, so the last match
            ' wins. If no node matches the chosen id, the text stays empty.
            For nLanguageIdx = 0 To oXMLDoc.DocumentElement.ChildNodes.Count - 1
                If Not IsNothing(oXMLDoc.DocumentElement.ChildNodes(nLanguageIdx).Attributes("lg")) Then
                    If nLanguageId = 2057 Then
                        If CInt(oXMLDoc.DocumentElement.ChildNodes(nLanguageIdx).Attributes("lg").Value) = 2057 Then _
                            sDefaultLicenceAgreement = oXMLDoc.DocumentElement.ChildNodes(nLanguageIdx).InnerXml
                    End If

                    If CInt(oXMLDoc.DocumentElement.ChildNodes(nLanguageIdx).Attributes("lg").Value) = nLanguageId Then _
                        m_strLicenceAgreement = oXMLDoc.DocumentElement.ChildNodes(nLanguageIdx).InnerXml
                End If
            Next

            If m_strLicenceAgreement = String.Empty Then m_strLicenceAgreement = sDefaultLicenceAgreement

            ' Line breaks are turned into HTML breaks so the text keeps its layout when shown.
            m_strLicenceAgreement = m_strLicenceAgreement.Replace(vbCrLf, "<br/>")

        End If
    End Sub

    ''' <summary>
    ''' Copies email, login and language from the posted form onto the loaded user, then saves it.
    ''' On failure, the user's LastException message (or a generic text) goes to m_strErrorMessage
    ''' and False is returned. cmbLanguage must be numeric, or CInt throws.
    ''' </summary>
    Private Function SaveUser() As Boolean
        m_MyUser.Email = Request.Params.Item("txtEmail")
        m_MyUser.Login = Request.Params.Item("txtLogin")
        m_MyUser.LanguageId = CInt(Request.Params.Item("cmbLanguage"))

        If m_MyUser.Save = False Then
            If Not IsNothing(m_MyUser.LastException) Then
                m_strErrorMessage = m_MyUser.LastException.Message
            Else
                m_strErrorMessage = "Unknown error."
            End If
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Signs in with the posted login and the password field "p", passing MainMenu.aspx as the
    ''' target. On failure, only the exception message, if there is one, is kept for display.
    ''' </summary>
    Private Sub Connect()
        Dim ocConn As New SyvonixUsers.UserConnection("MainMenu.aspx", m_MyTranslation, "../")
        If ocConn.Connect(Request.Params.Item("txtLogin"), Request.Params.Item("p"), True) = False Then
            If Not IsNothing(ocConn.LastException) Then m_strErrorMessage = ocConn.LastException.Message
        End If
    End Sub
End Class
