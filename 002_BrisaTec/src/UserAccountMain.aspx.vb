Imports SyvonixCommon.Application

Public Class UserAccountMain
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The page header control, filled in Page_Load.
    ''' </summary>
    Protected VBaselineUserAccount As VBaseline

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The title and description are translated keys. The icon path climbs two folders,
        ' matching the "../../" root path used by the other pages.
        VBaselineUserAccount.Title = m_MyTranslation("mnuAccount")
        VBaselineUserAccount.Description = m_MyTranslation("ttMnuAccount")
        VBaselineUserAccount.IconSrc = "../../Styles/Images/Icon32x/UserAccount.png"
    End Sub
End Class
