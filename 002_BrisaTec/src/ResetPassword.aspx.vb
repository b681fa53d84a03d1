Imports SyvonixExchange
Imports SyvonixCommon
Imports SyvonixDAL

''' <summary>
''' Handles forgotten-password requests. With action=1 it checks the login and email and sends the
''' reset email, answering with an &lt;r&gt; element that is empty on success or holds the error
''' text.
''' </summary>
Public Class ResetPassword
    Inherits System.Web.UI.Page

    Private Enum eAction As Integer
        None = 0
        Send = 1
    End Enum

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Private m_nAction As eAction = eAction.None
    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected VBaselinePasswordReset As VBaseline
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without an action only the title and icon are set.
        If Request.Params("action") <> String.Empty Then
            m_nAction = CInt(Request.Params("action"))
        End If

        Select Case m_nAction
            Case eAction.Send
                SendEmail()
        End Select

        Me.VBaselinePasswordReset.Title = m_MyTranslation("lblForgotPassword")
        Me.VBaselinePasswordReset.IconSrc = "../../Styles/Images/Icon32x/ResetPassword.png"
    End Sub

    Private Sub SendEmail()
        Dim strReq As String
        Dim nUserId As Integer

        Dim strLogin As String = Request.Params("l")
        Dim strEmail As String

        ' Looks up the user by login; when no row is found, nUserId stays 0.
        strReq = "SELECT UserId FROM AV_Users WHERE UserLogin='" & Query.FormatString(strLogin) & "';"
        Dim oRs As IDataReader = QueryFactory.GetQuery().GetReader(strReq)
        nUserId = 0
        If oRs.Read() Then
            nUserId = oRs.Item("UserId")
        End If

        oRs.Close()
        ' An unknown login and a wrong email return the same message, so the response does not
        ' reveal which check failed.
        If nUserId = 0 Then
            Response.Write("<r>" & m_MyTranslation("MsgInvalidEmailOrLogin") & "</r>")
            ' Response.End stops the request here, so Page_Load's title setup never runs for Send
            ' requests.
            Response.End()
            Exit Sub
        End If

        Dim MyUser As New SyvonixUsers.User(nUserId)
        strEmail = Request.Params("e").ToLower

        ' Compared case-insensitively, since both sides are lowered.
        If MyUser.Email.ToLower <> strEmail Then
            Response.Write("<r>" & m_MyTranslation("MsgInvalidEmailOrLogin") & "</r>")
            Response.End()
            Exit Sub
        End If

        Dim oTemplate As IMailTemplate = MailFactory.GetMailTemplate(1)
        Dim oSender As IMailSender = MailFactory.GetMailSender()
        If oSender.Send(oTemplate, MyUser) Then
            csLog.Trace(csLog.eType.Infos, "User password reset", "The user " + MyUser.Login + " has requested a password reset email.", "BrisaTec.SendReset.aspx.SendEmail()")
            Response.Write("<r></r>")
            Response.End()
            Exit Sub
        End If

        Dim errormsg As String = m_MyTranslation("MsgCannotSendEmailUnknownError")
        ' The sender's own exception message takes precedence over the generic text.
        If Not IsNothing(oSender.LastException) Then
            errormsg = oSender.LastException.Message
        End If
        Response.Write("<r>" & errormsg & "</r>")
        Response.End()
    End Sub

End Class
