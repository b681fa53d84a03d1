''' <summary>
''' Exposes translation and application helper fields to its page markup; its load handler does
''' nothing at all.
''' </summary>
Public Class ProfileExport
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As SyvonixCommon.Translation = AppContext.GetTranslation
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
