Imports SyvonixAPI
Imports System.Data
Imports SyvonixCommon
Imports SyvonixDAL

''' <summary>
''' Builds the client script for the rich editor's context menu. It combines fixed edit commands
''' with a keyword submenu loaded from the database, plus one JavaScript insertion function per
''' keyword.
''' </summary>
Public Class RichEdit
    Inherits System.Web.UI.Page


    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    ''' <summary>
    ''' Accumulates JavaScript source: the menu setup, the MyContextMenu MenuBar declaration, then
    ''' both generated menus.
    ''' </summary>
    Protected m_strContextualMenu As String = ""
    ''' <summary>
    ''' Holds one InsertKW function per keyword, each named to match a menu item's Action.
    ''' </summary>
    Protected m_strFunctions As String = ""
    ''' <summary>
    ''' Web path of the email resource images. It is the AV_RelativeWebSitePath setting followed by
    ''' UserResources/EmailResources/, because Replace applies only to the literal.
    ''' </summary>
    Protected m_strUrlOfImage As String = ""
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()

#Region " Windows Form Designer generated code "

    'This call is requis by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: The method call is required by Web Form Designer
        'No modify with the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance()

        ' Set URL of images for richedit
        m_strUrlOfImage = AppSettings(SyvonixCommon.AppSettings.eKey.AV_RelativeWebSitePath) & "UserResources\EmailResources\".Replace("\", "/")

        'Script For the Contexual Menu
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"

        ' This variable name must match the MenuBarName given to both menus in
        ' CreateContextualMenu.
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"

        ' Called last, so the generated menus are appended after the MenuBar declaration.
        CreateContextualMenu()

    End Sub

    ''' <summary>
    ''' Builds two menus sharing the keyword items. mnuRoot holds the edit commands plus a keyword
    ''' submenu, and mnuCmdKeyWord holds the same keyword items at its top level.
    ''' </summary>
    Private Sub CreateContextualMenu()

        Dim MyContextMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")
        Dim MyContentMenu As csJSMenu
        Dim MyContextMenuForClick As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuCmdKeyWord", "mnuCmdKeyWord")

        MyContextMenu.MenuBarName = "MyContextMenu"
        MyContextMenuForClick.MenuBarName = "MyContextMenu"

        'Undo
        MyContextMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuUndo", m_MyTranslation("mnuUndo")))
        MyContextMenu("mnuUndo").IconSrc = "../../../styles/images/Icon16x/Undo.png"
        MyContextMenu("mnuUndo").Action = "Undo"

        'SEPARATOR
        MyContextMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        'Cut
        MyContextMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuCut", m_MyTranslation("mnuCut")))
        MyContextMenu("mnuCut").IconSrc = "../../../styles/images/Icon16x/Cut.png"
        MyContextMenu("mnuCut").Action = "Cut"

        'Copy
        MyContextMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuCopy", m_MyTranslation("mnuCopy")))
        MyContextMenu("mnuCopy").IconSrc = "../../../styles/images/Icon16x/Copy.png"
        MyContextMenu("mnuCopy").Action = "Copy"

        'Paste
        MyContextMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuPaste", m_MyTranslation("mnuPaste")))
        MyContextMenu("mnuPaste").IconSrc = "../../../styles/images/Icon16x/Paste.png"
        MyContextMenu("mnuPaste").Action = "Paste"


        'Delete
        MyContextMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDelete", m_MyTranslation("mnuRemove")))
        MyContextMenu("mnuDelete").IconSrc = "../../../styles/images/Icon16x/Delete.png"
        MyContextMenu("mnuDelete").Action = "Delete"


        'SEPARATOR
        MyContextMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        'Select All
        MyContextMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSelectAll", m_MyTranslation("mnuSelectAll")))
        MyContextMenu("mnuSelectAll").Action = "SelectAll"


        ' Keyword submenu, filled from AV_ScriptKeyWords rows of KeyWordType 1 in the current
        ' language.
        MyContentMenu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuKeyWord", m_MyTranslation("mnuEmlKeyWords"))
        MyContentMenu.IconSrc = "../../../Styles/Images/Icon16x/KeyWord.png"

        Dim oRs As IDataReader
        Dim strReq As String
        strReq = "SELECT * from AV_ScriptKeyWords where LanguageId =" & _
                                    m_MyTranslation.LanguageId & " and KeyWordType=1"

        oRs = QueryFactory.GetQuery().GetReader(strReq)

        ' With no reader the submenu stays empty but is still added to the root menu.
        If Not IsNothing(oRs) Then
            Dim nKeyWordId As Integer
            Do While oRs.Read
                nKeyWordId = CInt(oRs("KeyWordId"))
                Select Case nKeyWordId
                    ' A separator is placed before each of these ids, in both menus alike.
                    Case 18, 24, 26, 28, 30, 33, 35
                        MyContentMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
                        MyContextMenuForClick.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
                End Select
                MyContentMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuKW" & CInt(oRs.Item("KeyWordId")), CStr(oRs.Item("KeyWordCaption"))))
                MyContentMenu("mnuKW" & CInt(oRs.Item("KeyWordId"))).Action = "InsertKW" & CInt(oRs.Item("KeyWordId"))
                ' The keyword item just built is also added to the click menu, so both menus list
                ' each keyword.
                MyContextMenuForClick.Add(MyContentMenu("mnuKW" & CInt(oRs.Item("KeyWordId"))))

                ' For keyword id 5 with insertion X, this emits function
                ' InsertKW5(){InsertKeyWord('??X??');}, and its name matches the Action set on the
                ' item.
                m_strFunctions &= "function InsertKW" & CInt(oRs.Item("KeyWordId")) & "(){" _
                               & "InsertKeyWord('??" & oRs.Item("KeyWordInsertion") & "??');}" & vbCrLf

            Loop
            oRs.Close()
        End If

        ' Marked as a content submenu of mnuRoot before being appended as the root's last entry.
        MyContentMenu.MenuBarName = "mnuRoot"
        MyContentMenu.isContentSubMenu = True
        MyContextMenu.Add(MyContentMenu)
        ' The root menu script comes first, then the click menu's script on a new line.
        m_strContextualMenu &= MyContextMenu.GetJSMenu(False)
        m_strContextualMenu &= vbCrLf & MyContextMenuForClick.GetJSMenu(False)
    End Sub


End Class
