''' <summary>
''' Page for listing, saving and deleting languages. Page_Load reads an optional posted action and
''' runs the save or delete handler first. It then rebuilds the language list, so the XML sent back
''' already includes that change, and last it builds the JavaScript for the contextual menu. The
''' handlers report their outcome through m_nErrorId (0 on success, -1 on failure) and
''' m_strErrorDescription, which the page reads along with m_strXmlFilePath and m_strContextualMenu.
''' Each request writes its own temporary XML file of the languages.
''' </summary>
Public Class LanguagesManagement
    Inherits System.Web.UI.Page

    Public Enum eAction
        None = 0
        Save = 1
        Delete = 2
    End Enum

    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Protected m_nActionId As eAction = eAction.None
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_strXmlFilePath As String = String.Empty
    Protected m_strContextualMenu As String = String.Empty

    ''' <summary>
    ''' Set to 0 after a successful save or delete and -1 after a failure; stays 0 when no action
    ''' was posted.
    ''' </summary>
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty

#Region " Code généré par le Concepteur Web Form "

    '''<summary>
    ''' Méthode requise pour le support du Concepteur - ne modifiez pas
    ''' le contenu de cette méthode avec l'éditeur de code.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN : requis par le Concepteur Web Form
        'Ne la modifiez pas à l'aide de l'éditeur de code.
        InitializeComponent()
    End Sub


#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        FlatTabLanguage.tabTitle = m_MyTranslation.Item("tabLanguages")

        ' Reset on each load so that only the current request decides whether anything is changed.
        m_nActionId = eAction.None
        ' Only a POST with a non-empty action field changes data; the text is cast straight to
        ' eAction, so "1" saves, "2" deletes and any other number falls through the Select with no
        ' effect.
        If Request.HttpMethod = "POST" And Request.Params.Item("action") <> "" Then
            m_nActionId = CType(Request.Params.Item("action"), eAction)
        End If

        Select Case m_nActionId
            Case eAction.Save
                SaveLanguage()
            Case eAction.Delete
                DeleteLanguage()
        End Select

        ' Loaded after the action so a language that was just saved or deleted already shows, or
        ' is gone, in the list sent back.
        LoadLanguages()

        'Lecture du Menu Contextuel
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        GetContextualMenu()

    End Sub

    'Permet de charger le fichier xml
    Private Sub LoadLanguages()
        Dim LanguagesList As New SyvonixCommon.XmlList
        Dim LanguagesListItem As SyvonixCommon.XmlListItem

        Dim Language As SyvonixCommon.ILanguage

        For Each Language In SyvonixCommon.LanguageFactory.GetEntireLanguageCollection
            ' Each item is keyed by the language Id as text and shows its Name; isD carries the
            ' disabled flag as an integer for the client.
            LanguagesListItem = New SyvonixCommon.XmlListItem(CStr(Language.Id), Nothing, Language.Name)
            LanguagesListItem.AdditionalProps.Add("isD", SyvonixCommon.Converter.ToInt(Language.IsDisabled))
            LanguagesList.Add(LanguagesListItem)
        Next
        m_strXmlFilePath = SyvonixCommon.AppContext.GetTempFile(".xml")
        LanguagesList.Write(m_strXmlFilePath)
        ' The temporary file path is turned into a URL and prefixed with four parent-folder steps
        ' to be resolved from this page.
        m_strXmlFilePath = "../../../../" & SyvonixCommon.AppContext.GetPathAsUrl(m_strXmlFilePath)

    End Sub
    'Permet la sauvegarde et la création d'une langue
    Private Sub SaveLanguage()

        Dim nLanguageId As Integer

        Dim Language As SyvonixCommon.ILanguage

        nLanguageId = CInt(Request.Params.Item("LgId"))

        'Chargement de la langue en cours
        Language = SyvonixCommon.LanguageFactory.GetLanguage(nLanguageId)
        ' An Id of 0 means no stored language matched LgId, so the posted value becomes the LCID
        ' of a new language that Save creates; otherwise the existing language is updated.
        If Language.Id = 0 Then
            Language.SetLCID(nLanguageId)
        End If
        Language.Name = Request.Params.Item("LgName")
        Language.DecimalSymbol = Request.Params.Item("DecSymbol")
        Language.ThousandSeparator = Request.Params.Item("ThousandSep")
        ' CBool accepts posted text such as "True", "False" or a number, where any non-zero number
        ' counts as True.
        Language.IsRightToLeft = CBool(Request.Params.Item("IsRightToLeft"))
        Language.IsDisabled = CBool(Request.Params.Item("IsDisabled"))

        If Language.Save Then
            m_strErrorDescription = String.Empty
            m_nErrorId = 0
            mdUsefull.TraceInReport(csReportEvent.eEventType.SaveLanguage, 0, Language.Id, 0, 0)
        Else
            ' Prefer the exception text from the failed save, and otherwise fall back to the
            ' generic unknown error formatted for JavaScript.
            If Not IsNothing(Language.LastException) Then
                m_strErrorDescription = Language.LastException.Message
            Else
                Dim csErr As New csError(csError.eCustomError.eUNKNOWN, "", "")
                m_strErrorDescription = csErr.MessageForJS()
            End If
            m_nErrorId = -1
        End If


    End Sub
    'Permet de supprimer une langue
    Private Sub DeleteLanguage()
        Dim nLanguageId As Integer
        Dim Language As SyvonixCommon.ILanguage

        nLanguageId = CInt(Request.Params.Item("LgId"))

        'Chargement de la langue en cours
        Language = SyvonixCommon.LanguageFactory.GetLanguage(nLanguageId)

        If Language.Delete Then
            m_nErrorId = 0
            m_strErrorDescription = String.Empty
            ' The trace records the requested id rather than reading it back from the deleted
            ' object.
            mdUsefull.TraceInReport(csReportEvent.eEventType.DeleteLanguage, 0, nLanguageId, 0, 0)
        Else
            m_nErrorId = -1
            m_strErrorDescription = Language.LastException.Message
        End If
    End Sub

    Private Sub GetContextualMenu()
        Dim nsJsMenuRoot As csJSMenu
        Dim nsJsMenuItem As csJSMenu

        ' The root is tied to the MyContextMenu bar declared in Page_Load, and each item's Action
        ' string is emitted into the menu script for the client side.
        nsJsMenuRoot = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")
        nsJsMenuRoot.MenuBarName = "MyContextMenu"

        'Ajout de langue
        nsJsMenuItem = New csJSMenu(csJSMenu.eItemMenu.Item, "mnuAddLanguage", m_MyTranslation.Item("mnuAddLanguage"))
        nsJsMenuRoot.Add(nsJsMenuItem)
        nsJsMenuRoot.Item("mnuAddLanguage").IconSrc = "../../../../Styles/Images/Icon16x/Language.png"
        nsJsMenuRoot.Item("mnuAddLanguage").Action = "addLanguage"

        'Action de traduction
        nsJsMenuRoot.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        nsJsMenuItem = New csJSMenu(csJSMenu.eItemMenu.Item, "mnuExport", m_MyTranslation.Item("mnuExportTranslation"))
        nsJsMenuRoot.Add(nsJsMenuItem)
        nsJsMenuRoot.Item("mnuExport").Action = "exportLanguage"

        nsJsMenuItem = New csJSMenu(csJSMenu.eItemMenu.Item, "mnuImport", m_MyTranslation.Item("mnuImportTranslation"))
        nsJsMenuRoot.Add(nsJsMenuItem)
        nsJsMenuRoot.Item("mnuImport").Action = "importLanguage"

        'Supprimer une langue
        nsJsMenuRoot.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        nsJsMenuItem = New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDelete", m_MyTranslation.Item("mnuRemove"))
        nsJsMenuRoot.Add(nsJsMenuItem)
        nsJsMenuRoot.Item("mnuDelete").IconSrc = "../../../../Styles/Images/Icon16x/Delete.png"
        nsJsMenuRoot.Item("mnuDelete").Action = "deleteLanguage"

        'Rafraichir la liste
        nsJsMenuRoot.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        nsJsMenuItem = New csJSMenu(csJSMenu.eItemMenu.Item, "mnuRefresh", m_MyTranslation.Item("mnuReloadList"))
        nsJsMenuRoot.Add(nsJsMenuItem)
        nsJsMenuRoot.Item("mnuRefresh").IconSrc = "../../../../Styles/Images/Icon16x/Refresh.png"
        nsJsMenuRoot.Item("mnuRefresh").Action = "refresh"
        nsJsMenuItem = New csJSMenu(csJSMenu.eItemMenu.Item, "mnuProperties", m_MyTranslation.Item("mnuProperties"))
        nsJsMenuRoot.Add(nsJsMenuItem)
        nsJsMenuRoot.Item("mnuProperties").IconSrc = "../../../../Styles/Images/Icon16x/Settings.png"
        nsJsMenuRoot.Item("mnuProperties").Action = "showProperties"

        ' Appended to the prefix set in Page_Load to finish the script that the page emits.
        m_strContextualMenu &= nsJsMenuRoot.GetJSMenu(False)
    End Sub
End Class
