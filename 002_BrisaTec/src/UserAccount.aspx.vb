Imports System.Web
Imports SyvonixCommon.Application

Public Class UserAccount
    Inherits System.Web.UI.Page

    Public Enum eActionId
        None = 0
        [Save] = 1
    End Enum

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    Protected m_nActionId As eActionId = eActionId.None
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser
    Protected MyUserInfo As UserAccountControl
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only a POST with a non-empty ActionId can trigger a save. A non-numeric value makes CInt
        ' throw.
        If Request.HttpMethod = "POST" And Request.Params("ActionId") <> String.Empty Then m_nActionId = CInt(Request.Params("ActionId"))

        Select Case m_nActionId
            Case eActionId.Save
                SaveUser()
        End Select

        ' The control is configured after any save, so it receives the refreshed m_MyUser rather
        ' than the copy loaded with the page.
        MyUserInfo.RelUrlPathToRoot = "../../"
        MyUserInfo.User = m_MyUser
        MyUserInfo.IsActualPasswordRequired = True
    End Sub

    Private Sub SaveUser()
        ' The session is refreshed before GetUser, so the edits apply to a fresh user object,
        ' which then replaces m_MyUser.
        SyvonixCommon.AppContext.RefreshSession()
        m_MyUser = SyvonixCommon.AppContext.GetUser()
        With m_MyUser
            .Name = Request.Params("txtName")
            .Email = Request.Params("txtEmail")
            .Login = Request.Params("txtLogin")
            .LanguageId = CInt(Request.Params("cmbLanguage"))
            If Not m_MyUser.Save() Then
                ' On failure the real exception is logged through TreatError. The browser only
                ' gets a generic unknown-error message formatted for JavaScript.
                Dim CurrentErr As New csError(m_MyUser.LastException, "BrisaTec.UserAccountIFrame.aspx.vb.SaveUser()", _
                                                                 "Try to save user", "", _
                                                                 csError.eCustomError.e_No_Error)
                CurrentErr.TreatError(csLog.eType.Errors)
                Dim csErr As New csError(csError.eCustomError.eUNKNOWN, "", "")
                m_strErrorDescription = csErr.MessageForJS
            End If
        End With

        ' The RememberUser cookie stores the language id for 30 days and is written whatever Save
        ' returned. Its Secure flag follows the current request, so a cookie set over HTTPS is
        ' sent only over HTTPS.
        Dim cookUser As New HttpCookie("RememberUser")
        cookUser.Item("Language") = CStr(m_MyUser.LanguageId)
        cookUser.Expires = DateTime.Now.AddDays(30)
        cookUser.Secure = Request.IsSecureConnection
        Response.Cookies.Add(cookUser)
    End Sub
End Class
