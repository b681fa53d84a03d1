''' <summary>
''' Shows and saves the SMTP and sender settings and lists the mail templates, with posted actions
''' to save those settings or delete a template. Page_Load builds the context menus, runs the posted
''' action, writes the template list with LoadEmails and only then reads the settings into protected
''' fields. This order means a save or deletion made in the same request already shows. Settings go
''' through the AppSettings instance from GetInstance: ReloadConst writes them key by key and its
''' Save call persists them.
''' </summary>
Public Class EmailsManagement
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_strSmtpServer As String = String.Empty
    ''' <summary>
    ''' Overwritten from AppSettings on every load, so 25 is only the value before that.
    ''' </summary>
    Protected m_nSmtpPort As Integer = 25
    ''' <summary>
    ''' Holds either an empty string or " checked", with its leading space, depending on the
    ''' SmtpEnableSsl setting.
    ''' </summary>
    Protected m_strIsSSL As String = String.Empty
    Protected m_strSmtpUserName As String = String.Empty
    Protected m_strSmtpPassword As String = String.Empty
    Protected m_strSenderDisplayName As String = String.Empty
    Protected m_strSenderAddress As String = String.Empty
    Protected m_strContextualMenu As String = String.Empty
    Protected m_nAction As eAction = eAction.None
    Protected m_strXmlFileName As String = String.Empty

    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance()
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Enum eAction
        None = 0
        SaveConst = 1
        DeleteEmail = 2
    End Enum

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Contextual menu
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        GetContextualMenu()

        ' The posted number selects the enum member. A missing nAction leaves None, and a
        ' non-numeric one throws.
        If Request.HttpMethod = "POST" And Request.Params("nAction") <> "" Then
            m_nAction = CType(Request.Params("nAction"), eAction)
        End If

        Select Case m_nAction
            Case eAction.SaveConst
                ReloadConst()
            Case eAction.DeleteEmail
                DeleteEmail()
        End Select

        'Get templates file
        LoadEmails()

        'SMTP properties
        m_strSmtpServer = AppSettings(SyvonixCommon.AppSettings.eKey.SmtpServer)
        ' A stored port that is not numeric makes this CType throw. ReloadConst saves the posted
        ' port text as is, so such a value fails here in the same request.
        m_nSmtpPort = CType(AppSettings(SyvonixCommon.AppSettings.eKey.SmtpPort), Integer)

        If SyvonixCommon.Converter.ToBoolean(AppSettings(SyvonixCommon.AppSettings.eKey.SmtpEnableSsl)) Then m_strIsSSL = " checked"
        m_strSmtpUserName = AppSettings(SyvonixCommon.AppSettings.eKey.SmtpUserName)
        m_strSmtpPassword = AppSettings(SyvonixCommon.AppSettings.eKey.SmtpPassword)

        m_strSenderDisplayName = AppSettings(SyvonixCommon.AppSettings.eKey.Sender_DisplayName)
        m_strSenderAddress = AppSettings(SyvonixCommon.AppSettings.eKey.Sender_Address)
    End Sub

    ''' <summary>
    ''' Writes a &lt;ROOT&gt; document with one line per mail template to a temporary UTF-8 file
    ''' whose URL is worked out before writing. The Using block closes the file even if reading a
    ''' template throws. With no templates only the two ROOT lines are written.
    ''' </summary>
    Private Sub LoadEmails()
        Dim strTemlateFilePath As String

        strTemlateFilePath = SyvonixCommon.AppContext.GetTempFile(".xml")
        m_strXmlFileName = String.Concat("../../../..", SyvonixCommon.AppContext.GetPathAsUrl(strTemlateFilePath))

        Using f As New IO.StreamWriter(strTemlateFilePath, False, System.Text.Encoding.UTF8)
            f.WriteLine("<ROOT>")

            For Each oMT As SyvonixExchange.IMailTemplate In SyvonixExchange.MailFactory.GetMailTemplateCollection()
                ' The extra attribute is passed already formatted as d="...", with the description
                ' run through HtmlEncode before the quotes are added around it.
                f.WriteLine(GetXmlNodeListAsString(CStr(oMT.Id), oMT.Name, "0", "d=""" & HtmlEncode(oMT.Description) & """"))
                oMT = Nothing
            Next

            f.WriteLine("</ROOT>")
        End Using
    End Sub

    Private Sub DeleteEmail()
        Dim oMsg As SyvonixExchange.IMailTemplate
        ' A missing EmailId converts to 0, and a non-numeric one throws before any lookup.
        oMsg = SyvonixExchange.MailFactory.GetMailTemplate(CType(Request.Params("EmailId"), Integer))
        oMsg.Delete()
    End Sub

    ''' <summary>
    ''' Copies the posted form fields into AppSettings one key at a time and persists them with a
    ''' single Save at the end.
    ''' </summary>
    Private Sub ReloadConst()
        AppSettings(SyvonixCommon.AppSettings.eKey.SmtpServer) = Request.Params("txtSmtpServer")
        AppSettings(SyvonixCommon.AppSettings.eKey.SmtpPort) = Request.Params("txtSmtpPort")
        Dim IsSSL As Boolean = False
        ' An unchecked checkbox is not posted, so Params returns Nothing, which VB compares equal
        ' to String.Empty. Any posted value counts as enabled.
        If Request.Params("chkEnableSsl") <> String.Empty Then IsSSL = True

        AppSettings(SyvonixCommon.AppSettings.eKey.SmtpEnableSsl) = CStr(SyvonixCommon.Converter.ToInt(IsSSL))

        AppSettings(SyvonixCommon.AppSettings.eKey.Sender_DisplayName) = Request.Params("txtSenderDisplayName")
        AppSettings(SyvonixCommon.AppSettings.eKey.Sender_Address) = Request.Params("txtSenderAddress")

        AppSettings(SyvonixCommon.AppSettings.eKey.SmtpUserName) = Request.Params("txtSmtpUserName")
        AppSettings(SyvonixCommon.AppSettings.eKey.SmtpPassword) = Request.Params("txtSmtpPassword")

        AppSettings.Save()
    End Sub

    ''' <summary>
    ''' Builds two menus on the same MyContextMenu bar. One opens, closes and toggles the two tabs.
    ''' The other holds template actions: new, remove, send and properties. Each menu's script is
    ''' appended before oJsMenu is reused for the next one.
    ''' </summary>
    Private Sub GetContextualMenu()
        Dim oJsMenu As csJSMenu
        oJsMenu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuTab", "mnuTab")
        oJsMenu.MenuBarName = "MyContextMenu"
        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuTabOpen", m_MyTranslation("mnuOpenAllTabs")))
        oJsMenu("mnuTabOpen").Action = "OpenAllTab"
        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuTabClose", m_MyTranslation("mnuCloseAllTabs")))
        oJsMenu("mnuTabClose").Action = "CloseAllTab"
        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab0", m_MyTranslation("tabMailConfig")))
        oJsMenu("mnuTab0").Checked = True
        oJsMenu("mnuTab0").Action = "ManageTabWithMenu"
        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.CheckBox, "mnuTab1", m_MyTranslation("tabEmailsList")))
        oJsMenu("mnuTab1").Checked = True
        oJsMenu("mnuTab1").Action = "ManageTabWithMenu"

        m_strContextualMenu &= oJsMenu.GetJSMenu(False)

        oJsMenu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuEmail", "mnuEmail")
        oJsMenu.MenuBarName = "MyContextMenu"
        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuNew", m_MyTranslation("mnuNew")))
        oJsMenu("mnuNew").IconSrc = "../../../../Styles/Images/Icon16x/New.png"
        oJsMenu("mnuNew").Action = "NewEmail"
        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuRemove", m_MyTranslation("mnuRemove")))
        oJsMenu("mnuRemove").IconSrc = "../../../../Styles/Images/Icon16x/Delete.png"
        oJsMenu("mnuRemove").Action = "DeleteEmail"
        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSendEmail", m_MyTranslation("mnuSendEmail")))
        oJsMenu("mnuSendEmail").Action = "sendEmail"
        oJsMenu("mnuSendEmail").IconSrc = "../../../../Styles/Images/Icon16x/Email.png"
        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        oJsMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuProperties", m_MyTranslation("mnuProperties")))
        oJsMenu("mnuProperties").IconSrc = "../../../../Styles/Images/Icon16x/Settings.png"
        oJsMenu("mnuProperties").Action = "ShowProperties"

        m_strContextualMenu &= oJsMenu.GetJSMenu(False)
    End Sub


End Class
