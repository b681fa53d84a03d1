
''' <summary>
''' Dialog of one e-mail template (EmailsManagement's New and Properties): name, description, and subject and body
''' in one language. Action=1 saves; the result goes to the page through m_nErrorId (0 ok, -1 error).
''' </summary>
Public Class EmailProperties
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()
    Protected m_MyTemplate As SyvonixExchange.IMailTemplate
    Protected m_MyText As SyvonixExchange.IMailTemplateTranslation
    Protected m_nLanguageId As Integer
    Protected m_strLanguageOption As String = String.Empty
    Protected m_nActionId As Integer = 0
    Protected m_nErrorId As Integer = 0

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without EmailId the factory gives a new template; a non-numeric EmailId makes CInt
        ' throw.
        m_MyTemplate = If(Request.Params("EmailId") <> "", SyvonixExchange.MailFactory.GetMailTemplate(CInt(Request.Params("EmailId"))), SyvonixExchange.MailFactory.GetMailTemplate())
        ' Without LanguageId the language of the current translation is used.
        m_nLanguageId = If(Request.Params("LanguageId") <> "", CInt(Request.Params("LanguageId")), m_MyTranslation.LanguageId)
        ' The translation is found by the language id as text; when the template has none, the
        ' factory makes one for that language, which Translations.Update takes in on save.
        m_MyText = If(m_MyTemplate.Translations.GetFromUniqueIdentifier(CStr(m_nLanguageId)), SyvonixExchange.MailFactory.GetMailTemplateTranslation(m_nLanguageId))

        ' Only a POST with Action=1 writes; m_nActionId tells the page a save was tried and
        ' m_nErrorId whether Save failed.
        If Request.HttpMethod = "POST" And Request.Params("Action") = "1" Then
            m_nActionId = 1
            m_MyTemplate.Name = Request.Params("txtName")
            m_MyTemplate.Description = Request.Params("txtDescription")
            m_MyText.Subject = Request.Params("txtSubject")
            m_MyText.Body = Request.Params("txtBody")
            m_MyTemplate.Translations.Update(m_MyText)
            If Not m_MyTemplate.Save() Then m_nErrorId = -1
        End If

        ' Every language becomes an option, and the one being edited is marked selected.
        For Each language As SyvonixCommon.ILanguage In SyvonixCommon.LanguageFactory.GetEntireLanguageCollection()
            m_strLanguageOption &= csFormatting.GetSelectOption(CStr(language.Id), language.Name, language.Id = m_nLanguageId)
        Next
    End Sub

End Class
