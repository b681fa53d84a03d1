Imports SyvonixCommon.Application

Public Class UserPassword
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents PasswordCtrl As UserPasswordControl

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

    Private Enum eAction
        None = 0
        GetQuality = 1
        ''' <summary>
        ''' Save has no explicit value, so it takes 2, following GetQuality = 1.
        ''' </summary>
        [Save]
    End Enum

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim nAction As eAction = eAction.None
        If Request.Params("action") <> String.Empty Then
            ' The posted action string is converted to the enum, and a non-numeric value throws.
            nAction = CType(Request.Params("action"), eAction)
            ' Save is reduced to None on anything but POST, while GetQuality is allowed with any
            ' method.
            If Request.HttpMethod <> "POST" And nAction = eAction.Save Then nAction = eAction.None
        End If

        ' InitUser runs before either action, so GetQuality and Save work on the loaded user.
        PasswordCtrl.InitUser()
        PasswordCtrl.RelUrlPathToRoot = "../../"

        Select Case nAction
            Case eAction.GetQuality
                PasswordCtrl.GetQuality()
                ' Flush sends the control's output right away. With no action, the page renders
                ' normally.
                Response.Flush()
            Case eAction.Save
                PasswordCtrl.Save()
                Response.Flush()
        End Select
    End Sub
End Class
