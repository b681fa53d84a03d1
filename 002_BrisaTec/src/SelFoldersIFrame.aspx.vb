Option Strict Off
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports System.Xml
Imports System.Text

Partial Public Class SelFoldersIFrame
    Inherits System.Web.UI.Page

    'Enumerators
    Public Enum eAction
        ''' <summary>
        ''' Page_Load converts the posted "Action" string straight to this enum, so these numbers
        ''' matter: a client posting "3" triggers a rename and "4" saves loading options.
        ''' </summary>
        None = 0
        Save = 1
        Remove = 2
        Rename = 3
        SaveLoadingOptions = 4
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

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Private m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser
    ''' <summary>
    ''' m_MyUser is declared above this line because instance field initializers run in declaration
    ''' order; if it were moved below, it would still be Nothing when Id is read here.
    ''' </summary>
    Protected m_nUserId As Integer = m_MyUser.Id

    ''' <summary>
    ''' URL of the temp XML file that GenerateList writes; it stays empty when no folder is
    ''' selected.
    ''' </summary>
    Protected m_strXmlFile As String = String.Empty
    ''' <summary>
    ''' Holds JavaScript: Page_Load first writes the menu prototype setup and the MyContextMenu
    ''' declaration, then CreateContextualMenu appends the generated menu.
    ''' </summary>
    Protected m_strContextualMenu As String = String.Empty
    Protected m_nAction As eAction = eAction.None
    ''' <summary>
    ''' Any of the four action handlers sets this to -1, with a message, when the permission check
    ''' or the save or delete fails; 0 means success.
    ''' </summary>
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    ''' <summary>
    ''' GenerateList sets this to "p=" followed by the portfolio key.
    ''' </summary>
    Protected m_strParam As String = String.Empty
    ''' <summary>
    ''' Holds the IsUseBrisaTecReader setting as the text "true" or "false" in lower case, not as a
    ''' Boolean.
    ''' </summary>
    Protected m_isUseBrisaTecReader As String = "false"
    ''' <summary>
    ''' Folder to list; it comes from the posted FolderId or, for item actions, from the item's own
    ''' PortfolioId.
    ''' </summary>
    Protected m_nFolderId As Integer = 0
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Page.EnableViewState = False

        ' An "ajax" parameter turns the page into the reorder endpoint, which writes its own
        ' response and skips the menu, action and list work below.
        If Not String.IsNullOrEmpty(Request.Params("ajax")) Then
            TreatAjax()
            Exit Sub
        End If

        Dim AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance
        ' Converts the setting to Boolean and then to "true" or "false"; GetCreateLinkMenu reads
        ' the same setting again to choose the link menu.
        m_isUseBrisaTecReader = SyvonixCommon.Converter.ToBoolean(AppSettings(SyvonixCommon.AppSettings.eKey.IsUseBrisaTecReader)).ToString.ToLower

        ' Initialise le menu contextuel
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        ' Must run after the prefix above, because the generated menu attaches to the
        ' MyContextMenu variable declared there.
        Me.CreateContextualMenu()

        ' Actions are only honoured on POST, so a GET carrying Action leaves m_nAction at None.
        ' CType converts the numeric string to the enum, e.g. "2" becomes Remove; a non-numeric
        ' value throws.
        If Request.HttpMethod = "POST" And Request.Params("Action") <> "" Then
            m_nAction = CType(Request.Params("Action"), eAction)
        End If

        ' CInt throws on a non-numeric FolderId.
        If Request.Params("FolderId") <> String.Empty Then
            m_nFolderId = CInt(Request.Params("FolderId"))
        End If

        ' None and values outside the enum match no case and fall through to list generation.
        Select Case m_nAction
            Case eAction.Rename
                RenamePortfolioItem()
            Case eAction.Save
                SavePortfolio()
            Case eAction.Remove
                DeletePortfolioItem()
            Case eAction.SaveLoadingOptions
                SaveLoadingOptions()
        End Select

        ' Item actions set m_nFolderId from the item, so the list is regenerated for that item's
        ' folder even when no FolderId was posted.
        If m_nFolderId <> 0 Then
            GenerateList()
        End If

    End Sub

    ''' <summary>
    ''' Reorders portfolio items from "order", a list of ids separated by semicolons, giving
    ''' positions in list order. Example: "5;0;9;" skips the empty entry and id 0, then gives item 5
    ''' position 0 and item 9 position 1.
    ''' </summary>
    Private Sub TreatAjax()
        Response.Clear()
        If Not String.IsNullOrEmpty(Request.Params("order")) Then
            Dim portfolioItemIds() As String = Request.Params("order").Split(";")
            Dim i As Integer = 0
            Dim j As Integer = 0

            For j = 0 To portfolioItemIds.Length - 1
                If portfolioItemIds(j) <> String.Empty Then
                    Dim currentPortfolioItemId As Integer = CInt(portfolioItemIds(j))
                    If currentPortfolioItemId <> 0 Then
                        Dim curPortfolioItem As Analysis.UserData.IPortfolioItem = Analysis.UserData.PortfolioFactory.GetPortfolioItem(currentPortfolioItemId)
                        ' i advances only for items that exist and whose folder passes
                        ' IsAllowedFolder, so positions stay contiguous even when ids are skipped.
                        If Not IsNothing(curPortfolioItem) AndAlso SaveToPortFolioIFrame.IsAllowedFolder(curPortfolioItem.PortfolioId) Then
                            curPortfolioItem.ChangeOrder(i)
                            i += 1
                        End If
                    End If
                End If
            Next
        End If
        ' The reply is always err 0, whatever was skipped; Response.End ends the request, so no
        ' page markup follows.
        Response.Write("<err>0</err>")
        Response.End()

    End Sub

    ''' <summary>
    ''' Writes one XML node per item of the current folder inside a root element to a temp file,
    ''' then exposes that file's URL and the folder key to the page. An empty folder produces just
    ''' "&lt;root&gt;&lt;/root&gt;".
    ''' </summary>
    Private Sub GenerateList()
        Dim CurrentPortfolio As Analysis.UserData.IPortfolio = Analysis.UserData.PortfolioFactory.GetPortfolio(m_nFolderId)
        Dim strResult As New StringBuilder

        strResult.Append("<root>")
        Dim PortfolioItem As Analysis.UserData.IPortfolioItem
        For Each PortfolioItem In CurrentPortfolio.Items
            strResult.Append(GetXmlNodeListAsString(PortfolioItem.Id, PortfolioItem.Name, eNodeType.FolderContent, ""))
        Next
        strResult.Append("</root>")

        ' Each request gets a new temp file; it is written as UTF-8, and False means overwrite
        ' rather than append.
        Dim strTempFile As String = SyvonixCommon.AppContext.GetTempFile(".xml")

        Dim objFile As New System.IO.StreamWriter(strTempFile, False, System.Text.Encoding.UTF8)
        objFile.Write(strResult.ToString)
        objFile.Close()

        ' GetPathAsUrl turns the disk path into a site path, and the "../../.." prefix makes it
        ' relative to this page's location.
        m_strXmlFile = "../../.." & SyvonixCommon.AppContext.GetPathAsUrl(strTempFile)
        m_strParam = "p=" & CurrentPortfolio.GetKey

    End Sub

    ''' <summary>
    ''' Renames the folder from FolderName and, when exportOptions is posted, replaces the folder's
    ''' export settings from that XML.
    ''' </summary>
    Private Sub SavePortfolio()

        Dim CurrentPortfolio As Analysis.UserData.IPortfolio = Analysis.UserData.PortfolioFactory.GetPortfolio(m_nFolderId)

        CurrentPortfolio.Name = Request.Params("FolderName")

        If Request.Params("exportOptions") <> String.Empty Then
            'XTabOptions
            Dim xmlDoc As XmlDocument = New XmlDocument()
            ' Setting XmlResolver to Nothing stops LoadXml from fetching external DTDs or entities
            ' that the posted XML refers to.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(Request.Params("exportOptions"))

            ' Only the document element is passed to the factory.
            CurrentPortfolio.Settings.ExportOptions = Analysis.XTab.MergeOptionsFactory.GetExportOptions(xmlDoc.DocumentElement)
        End If

        ' Because of AndAlso, Save is never attempted when IsAllowed rejects the folder's ApplyTo
        ' and creator. Either failure lands in the Else branch with -1, and the message is the
        ' LastException text when there is one, otherwise "Unknown error".
        If SaveToPortFolioAsynch.IsAllowed(CurrentPortfolio.ApplyTo, CurrentPortfolio.CreatedBy) AndAlso CurrentPortfolio.Save Then
        Else
            m_nErrorId = -1
            m_strErrorDescription = "Unknown error"
            If Not IsNothing(CurrentPortfolio.LastException) Then
                m_strErrorDescription = CurrentPortfolio.LastException.Message
            End If
        End If

    End Sub

    ''' <summary>
    ''' Renames one item, given by FolderContentId, using the posted caption with its surrounding
    ''' spaces trimmed.
    ''' </summary>
    Private Sub RenamePortfolioItem()

        ' CType throws on a non-numeric FolderContentId.
        Dim CurrentPortfolioItem As Analysis.UserData.IPortfolioItem = Analysis.UserData.PortfolioFactory.GetPortfolioItem(CType(Request.Params("FolderContentId"), Integer))
        m_nFolderId = CurrentPortfolioItem.PortfolioId

        CurrentPortfolioItem.Name = Trim(Request.Params("FolderContentCaption"))

        ' Same pattern as SavePortfolio: the permission check runs before Save, and either failure
        ' sets -1 with the LastException message when available.
        If SaveToPortFolioIFrame.IsAllowedFolder(CurrentPortfolioItem.PortfolioId) AndAlso CurrentPortfolioItem.Save Then
        Else
            m_nErrorId = -1
            m_strErrorDescription = "Unknown error"
            If Not IsNothing(CurrentPortfolioItem.LastException) Then
                m_strErrorDescription = CurrentPortfolioItem.LastException.Message
            End If
        End If

    End Sub

    ''' <summary>
    ''' Updates an item's loading options from "loadingOptions", a list of "itemId:option" pairs
    ''' separated by semicolons; e.g. "12:1;15:0" calls Update("12", 1) and then Update("15", 0).
    ''' </summary>
    Private Sub SaveLoadingOptions()

        Dim CurrentPortfolioItem As Analysis.UserData.IPortfolioItem = Analysis.UserData.PortfolioFactory.GetPortfolioItem(CType(Request.Params("FolderContentId"), Integer))
        m_nFolderId = CurrentPortfolioItem.PortfolioId

        Dim loadingOptions As String() = Request.Params("loadingOptions").Split(";")
        Dim i As Integer = 0
        For i = 0 To loadingOptions.Length - 1
            ' Every entry must contain a colon followed by a number; an empty entry, such as one
            ' after a trailing semicolon, has no opt(1) and throws.
            Dim opt As String() = loadingOptions(i).Split(":")
            Dim itemId As String = opt(0)
            Dim loadingOption As Integer = CInt(opt(1))

            CurrentPortfolioItem.LoadingOptions.Update(itemId, CType(loadingOption, Analysis.UserData.ePortfolioItemLoadingType))
        Next

        ' The options are updated in memory before the permission check; only Save is gated by it.
        If SaveToPortFolioIFrame.IsAllowedFolder(CurrentPortfolioItem.PortfolioId) AndAlso CurrentPortfolioItem.Save Then
        Else
            m_nErrorId = -1
            m_strErrorDescription = "Unknown error"
            If Not IsNothing(CurrentPortfolioItem.LastException) Then
                m_strErrorDescription = CurrentPortfolioItem.LastException.Message
            End If
        End If

    End Sub

    ''' <summary>
    ''' Deletes the item; m_nFolderId is read before Delete so that the folder is still listed
    ''' afterwards.
    ''' </summary>
    Private Sub DeletePortfolioItem()

        Dim CurrentPortfolioItem As Analysis.UserData.IPortfolioItem = Analysis.UserData.PortfolioFactory.GetPortfolioItem(CType(Request.Params("FolderContentId"), Integer))
        m_nFolderId = CurrentPortfolioItem.PortfolioId

        ' Delete only runs when IsAllowedFolder passes.
        If SaveToPortFolioIFrame.IsAllowedFolder(CurrentPortfolioItem.PortfolioId) AndAlso CurrentPortfolioItem.Delete Then
        Else
            m_nErrorId = -1
            m_strErrorDescription = "Unknown error"
            If Not IsNothing(CurrentPortfolioItem.LastException) Then
                m_strErrorDescription = CurrentPortfolioItem.LastException.Message
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds the right-click menu for folder items and appends its generated JavaScript to
    ''' m_strContextualMenu; each Action is the string handed to the generated menu script for that
    ''' entry.
    ''' </summary>
    Private Sub CreateContextualMenu()
        Dim MyMainMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuMain", "mnuMain")
        ' Ties the top menu to the MyContextMenu variable declared in Page_Load.
        MyMainMenu.MenuBarName = "MyContextMenu"

        MyMainMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuRename", m_MyTranslation("mnuRename")))
        MyMainMenu("mnuRename").IconSrc = "../../../Styles/Images/Icon16x/Rename.png"
        MyMainMenu("mnuRename").Action = "renameContent"

        MyMainMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        MyMainMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDisplayDefinition", m_MyTranslation("mnuDisplayDefinition")))
        MyMainMenu("mnuDisplayDefinition").Action = "displayContent"
        MyMainMenu("mnuDisplayDefinition").IconSrc = "../../../Styles/Images/Icon16x/Definition.png"

        MyMainMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDisplayResult", m_MyTranslation("mnuDisplayResults")))
        MyMainMenu("mnuDisplayResult").Action = "displayResult"
        MyMainMenu("mnuDisplayResult").IconSrc = "../../../Styles/Images/Icon16x/Results.png"

        MyMainMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        'Exports
        Dim MyMenuExport As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuExport", m_MyTranslation("mnuExport"))
        MyMenuExport.IconSrc = "../../../Styles/Images/Icon16x/MsExcel.png"

        MyMenuExport.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuExportAll", m_MyTranslation("mnuAllItems")))
        MyMenuExport("mnuExportAll").Action = "doExportAll"
        MyMenuExport("mnuExportAll").IconSrc = "../../../Styles/Images/Icon16x/ExportAll.png"

        MyMenuExport.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuExportSelection", m_MyTranslation("mnuCurrentItem")))
        MyMenuExport("mnuExportSelection").Action = "doExportSelection"
        MyMenuExport("mnuExportSelection").IconSrc = "../../../Styles/Images/Icon16x/ExportCurrentPage.png"

        MyMenuExport.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuExportTabsML", m_MyTranslation("munExportTabsML")))
        MyMenuExport("mnuExportTabsML").Action = "doExporTabsML"

        ' Each submenu names the main menu's id "mnuMain" as its bar and is flagged as a submenu
        ' before it is added.
        MyMenuExport.MenuBarName = "mnuMain"
        MyMenuExport.isContentSubMenu = True
        MyMainMenu.Add(MyMenuExport)

        MyMainMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        'Link
        If (SyvonixCommon.AppContext.GetRight.Analyse.Item("Portfolio").Item("PortfolioLink").Visible) Then
            MyMainMenu.Add(Me.GetCreateLinkMenu())
            MyMainMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        End If

        MyMainMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        MyMainMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuLoadOption", m_MyTranslation("lblLoadingOptions")))
        MyMainMenu("mnuLoadOption").Action = "loadLoadingOptions"

        MyMainMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDelete", m_MyTranslation("mnuRemove")))
        MyMainMenu("mnuDelete").IconSrc = "../../../Styles/Images/Icon16x/Delete.png"
        MyMainMenu("mnuDelete").Action = "deleteContent"

        ' GetJSMenu(False) renders the whole tree, submenus included, to script.
        m_strContextualMenu &= MyMainMenu.GetJSMenu(False)

    End Sub

    ''' <summary>
    ''' Chooses between a single link item and a two-entry submenu, based on the IsUseBrisaTecReader
    ''' setting.
    ''' </summary>
    Private Function GetCreateLinkMenu() As csJSMenu
        Dim AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance

        If SyvonixCommon.Converter.ToBoolean(AppSettings(SyvonixCommon.AppSettings.eKey.IsUseBrisaTecReader)) Then
            Return Me.GetCreateLinkInReader()

        Else
            Return Me.GetCreateLinkInVista()

        End If
    End Function

    ''' <summary>
    ''' Returns a single item that creates a link to the folder only.
    ''' </summary>
    Private Function GetCreateLinkInReader() As csJSMenu
        Return New csJSMenu(csJSMenu.eItemMenu.Item, "mnuCreateLink", m_MyTranslation("mnuCreateFolderLink")) With {.Action = "createFolderLink", .MenuBarName = "mnuMain"}
    End Function

    ''' <summary>
    ''' Submenu offering a link either to the folder or to the selected folder content; like the
    ''' export submenu, it attaches to mnuMain.
    ''' </summary>
    Private Function GetCreateLinkInVista() As csJSMenu
        Dim menu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuCreateLink", m_MyTranslation("mnuCreateFolderLink"))
        menu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuCreateLinkFolder", m_MyTranslation("mnuCreateLinkFolder")))
        menu("mnuCreateLinkFolder").Action = "createFolderLink"

        menu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuCreateLinkFolderContent", m_MyTranslation("mnuCreateLinkFolderContent")))
        menu("mnuCreateLinkFolderContent").Action = "createFolderContentLink"

        menu.MenuBarName = "mnuMain"
        menu.isContentSubMenu = True

        Return menu
    End Function

End Class
