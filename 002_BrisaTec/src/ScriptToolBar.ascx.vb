Imports Analysis.XTab
Imports SyvonixCommon.AppContext
Imports SyvonixCommon
Imports SyvonixSurvey
Imports SyvonixUsers
Imports SyvonixLogs
Imports SyvonixDAL

''' <summary>
''' Builds HTML and JavaScript text into protected string fields for a script editor: a textarea,
''' per-response script assignments and rows, keyword insert functions and a context menu. Load
''' picks the keyword separator and line-break flag, then InitForm fills the rest according to
''' IsClosed, so GlobalScript, IsCalculatedQuestion, IsClosed and Responses must be set before Load
''' runs.
''' </summary>
Public Class ScriptToolBar
    Inherits System.Web.UI.UserControl

#Region "Variables Declaration"
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation

    ''' <summary>
    ''' The caption and insertion fields for And, Or and Not are filled only from keyword rows whose
    ''' KeyWordId is 1, 2 or 10; they stay empty when no such row is read.
    ''' </summary>
    Protected m_strAndCaption As String = ""
    Protected m_strOrCaption As String = ""
    Protected m_strNotCaption As String = ""
    Protected m_strAndKWInsert As String = ""
    Protected m_strOrKWInsert As String = ""
    Protected m_strNotKWInsert As String = ""

    Protected m_strDefaultKeyWordSeparator As String = ""
    ''' <summary>
    ''' Holds the attribute text "checked" when the user's IsBreakLine flag is set, and stays empty
    ''' otherwise.
    ''' </summary>
    Protected m_strIsUseBreakLine As String = ""

    ''' <summary>
    ''' This is a CSS display value, switched to block only in the closed-script branch of InitForm.
    ''' </summary>
    Protected m_strIsMod As String = "display:none"

    Protected m_strTextArea As String = ""
    Protected m_strStyle As String = ""

    Protected m_isCalculatedQuestion As Boolean = False

    Protected m_strGlobalScript As String = ""
    Protected m_strContextualMenu As String = ""
    Protected m_strFunctions As String = ""

    Protected m_IsClosed As Boolean = False

    ''' <summary>
    ''' This starts as the factory's collection and is replaced through the Responses property;
    ''' InitForm reads it only when the script is closed.
    ''' </summary>
    Protected m_MyResponses As IResponseOfCalculatedQuestionCollection = CalculatedQuestionFactory.GetResponseCollection
    Protected m_strResponsesScript As String = String.Empty
    Protected m_strResponsesList As String = String.Empty

    ''' <summary>
    ''' The default of 1 is kept in open mode; in closed mode InitForm sets it to the response
    ''' count, for example 3 responses give 3, which is the next free zero-based index after TdMod_0
    ''' to TdMod_2.
    ''' </summary>
    Protected m_nNextResponsesId As Integer = 1

    ''' <summary>
    ''' The user is read from the application context once, when the control is constructed.
    ''' </summary>
    Private m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser
    ''' <summary>Web app helper instance</summary>
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance

#End Region

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region "Events Functions"

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'TRaitement pour la recuperation du separateur de mot clef de 
        'ScriptToolBar.js
        If m_MyUser.LastKeywordSeparator = "" Then
            m_strDefaultKeyWordSeparator = m_MyTranslation.Item("txtKeyWordOr")
        Else
            m_strDefaultKeyWordSeparator = m_MyUser.LastKeywordSeparator
        End If

        If m_MyUser.IsBreakLine Then
            m_strIsUseBreakLine = "checked"
        End If

        ' InitForm runs last so that it sees the property values set by the host page.
        Me.InitForm()
    End Sub

    ''' <summary>
    ''' Exactly one of two branches fills the textarea, display and padding fields; the context-menu
    ''' script is then built in both cases.
    ''' </summary>
    Private Sub InitForm()

        '*************************************************************************
        'When Script is closed
        If m_IsClosed Then
            ' In closed mode the textarea starts disabled and empty, and its onchange handler also
            ' calls SaveScriptInArray, because each response keeps its own script in the
            ' m_arrScriptMod array.
            m_strTextArea = "<textarea disabled onmouseover=""Drop();"" onchange=""SaveScriptInArray();p_wndParent.m_isEdit=true;"" rows=""12"" cols=""64"" name=""EditScript"" id=""EditScript"" onmousedown=""GetFocus();"" oncontextmenu=""PopupMenu();return false;"" class=""WinFormCaption""></textarea>"
            m_strIsMod = "display:block"
            m_strStyle = "PADDING-LEFT:6px"

            Dim MyEnum As IEnumerator(Of IResponseOfCalculatedQuestion) = m_MyResponses.GetEnumerator
            Dim nIndex As Integer = 0
            Dim strScript As String
            While MyEnum.MoveNext
                ' ex Script of 1st modality is stored in  m_arrScriptMod(0)
                strScript = csFormatting.JavaScriptEncode(MyEnum.Current.Script)
                ' VB does not treat a backslash as an escape, so this swaps the six-character text
                ' \\r\\n for the four-character text \r\n, which a JavaScript string literal reads
                ' as a line break.
                strScript = strScript.Replace("\\r\\n", "\r\n")
                ' For the first response this appends m_arrScriptMod[0]="...encoded script..."; so
                ' each array index matches the row id TdMod_0 and the ModId attribute built below.
                m_strResponsesScript &= "m_arrScriptMod[" & nIndex & "]=""" & strScript & """;"

                ' Command to add the responses captions in mod list 
                m_strResponsesList &= "<tr><td height=""20px;"" style=""cursor:hand"" id=""TdMod_" & nIndex & """" _
                                        & " ModId=""" & nIndex & """" _
                                        & " onmousedown=""GetModalityScript(this);"" class=""Item"">" _
                                        & HttpUtility.HtmlEncode(MyEnum.Current.Caption) _
                                        & "</td></tr>"

                nIndex += 1
            End While

            m_nNextResponsesId = m_MyResponses.Count
        'When Script is open
        Else
            'Calcul de la taille de l'aire de texte
            Dim YRows As Integer = CInt(IIf(m_isCalculatedQuestion, 14, 10))
            Dim XCols As Integer = CInt(IIf(m_isCalculatedQuestion, 105, 96))

            ' In open mode the single global script is HTML-encoded inside the textarea, so
            ' characters such as < and & survive as text.
            m_strTextArea = "<textarea  onmouseover=""Drop();"" onchange=""p_wndParent.m_isEdit=true;"" rows=""" & YRows & """ cols=""" & XCols & """ name=""EditScript"" id=""EditScript"" onmousedown=""GetFocus();"" oncontextmenu=""PopupMenu();return false;""  class=""WinFormCaption"">" & HttpUtility.HtmlEncode(m_strGlobalScript) & "</textarea>"

            m_strIsMod = "display:none"
            m_strStyle = String.Empty
        End If
        '*************************************************************************
        'Contextual menu content
        Me.m_strContextualMenu = "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        Me.m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        Me.m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        ' CreateContextualMenu appends the menu definitions to this prefix and fills the keyword
        ' fields and m_strFunctions as a side effect.
        Call CreateContextualMenu()

    End Sub

    ''' <summary>
    ''' Emits three menus into m_strContextualMenu: the root edit menu with a keyword submenu, a
    ''' separate keyword command menu, and a modality menu with Rename, Add and Delete.
    ''' </summary>
    Private Sub CreateContextualMenu()

        Dim MyRootMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")
        Dim MySuperMenu As csJSMenu
        ' This menu receives the same item objects as the keyword submenu, so both render the same
        ' keyword entries.
        Dim MyCmdKeyWordMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuCmdKeyWord", "mnuCmdKeyWord")

        MyRootMenu.MenuBarName = "MyContextMenu"
        MyCmdKeyWordMenu.MenuBarName = "MyContextMenu"

        'Underlying menu content
        MyRootMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuCut", m_MyTranslation.Item("mnuCut")))
        ' Items are looked up by the id passed to their constructor, so each id used here must
        ' match the one given to Add.
        MyRootMenu.Item("mnuCut").IconSrc = "../../../styles/images/Icon16x/Cut.png"
        MyRootMenu.Item("mnuCut").Action = "Cut"

        MyRootMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuCopy", m_MyTranslation.Item("mnuCopy")))
        MyRootMenu.Item("mnuCopy").IconSrc = "../../../styles/images/Icon16x/Copy.png"
        MyRootMenu.Item("mnuCopy").Action = "Copy"

        MyRootMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuPaste", m_MyTranslation.Item("mnuPaste")))
        MyRootMenu.Item("mnuPaste").IconSrc = "../../../styles/images/Icon16x/Paste.png"
        MyRootMenu.Item("mnuPaste").Action = "Paste"

        MyRootMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDelete", m_MyTranslation.Item("mnuRemove")))
        MyRootMenu.Item("mnuDelete").IconSrc = "../../../styles/images/Icon16x/Delete.png"
        MyRootMenu.Item("mnuDelete").Action = "Delete"

        MyRootMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        MyRootMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSelectAll", m_MyTranslation.Item("mnuSelectAll"))) 'SELECT ALL
        MyRootMenu.Item("mnuSelectAll").Action = "SelectAll"

        MyRootMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        MyRootMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuCompile", m_MyTranslation.Item("mnuCompile")))
        MyRootMenu.Item("mnuCompile").IconSrc = "../../../Styles/Images/Icon16x/Compile.png"
        MyRootMenu.Item("mnuCompile").Action = "Compile"

        'KEYWORD
        MySuperMenu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuKeyWord", m_MyTranslation.Item("mnuKeyWords"))
        MySuperMenu.IconSrc = "../../../Styles/Images/Icon16x/KeyWord.png"

        ' The query selects keywords for the current translation's language with KeyWordType 0,
        ' sorted by caption so the submenu appears in alphabetical order.
        Dim strSQLCmd As String = "SELECT * from AV_ScriptKeyWords where LanguageId =" & m_MyTranslation.LanguageId & " and KeyWordType=0 ORDER BY KeyWordCaption;"

        Dim MyDataReader As IDataReader = SyvonixDAL.QueryFactory.GetQuery().GetReader(strSQLCmd)
        ' When no reader is returned, the keyword submenu and command menu stay empty, and the
        ' And, Or and Not fields keep their empty defaults.
        If Not IsNothing(MyDataReader) Then
            Do While MyDataReader.Read
                ' The menu id comes from the row's id, for example KeyWordId 2 gives mnuKeyWord2,
                ' which is also the Action name KW2 set below.
                Dim strCmdMenuID As String = "mnuKeyWord" & CType(MyDataReader("KeyWordId"), Integer)
                Select Case CType(MyDataReader("KeyWordId"), Integer)
                    Case 1 : m_strAndCaption = CType(MyDataReader("KeyWordCaption"), String) : m_strAndKWInsert = CType(MyDataReader("KeyWordInsertion"), String)
                    Case 2 : m_strOrCaption = CType(MyDataReader("KeyWordCaption"), String) : m_strOrKWInsert = CType(MyDataReader("KeyWordInsertion"), String)
                    Case 10 : m_strNotCaption = CType(MyDataReader("KeyWordCaption"), String) : m_strNotKWInsert = CType(MyDataReader("KeyWordInsertion"), String)
                End Select

                MySuperMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, strCmdMenuID, CType(MyDataReader("KeyWordCaption"), String)))
                ' The tooltip is a translation lookup that uses the key stored in the row, not the
                ' caption.
                MySuperMenu(strCmdMenuID).ToolTipText = m_MyTranslation(CType(MyDataReader("ToolTipTranslationKey"), String))
                'mise en place des JS function
                m_strFunctions &= "function KW" & CType(MyDataReader("KeyWordId"), Integer) & "(){InsertKeyWord(""" & MyDataReader("KeyWordInsertion") & """);}" & ControlChars.NewLine
                MySuperMenu(strCmdMenuID).Action = "KW" & CType(MyDataReader("KeyWordId"), Integer)

                ' This is the same item object as in the submenu and is not a copy.
                MyCmdKeyWordMenu.Add(MySuperMenu(strCmdMenuID))
            Loop
            MyDataReader.Close()
        End If

        ' The submenu is attached under mnuRoot and flagged as holding a submenu before it is
        ' added as the root's last entry.
        MySuperMenu.MenuBarName = "mnuRoot"
        MySuperMenu.isContentSubMenu = True
        MyRootMenu.Add(MySuperMenu)

        'Init vars
        m_strContextualMenu &= MyRootMenu.GetJSMenu(False)
        m_strContextualMenu &= ControlChars.NewLine & MyCmdKeyWordMenu.GetJSMenu(False)


        'get menu for modality management 
        MyRootMenu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuModMgt", "mnuModMgt")
        MyRootMenu.MenuBarName = "MyContextMenu"

        'MODALITES
        MyRootMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuRenameMod", m_MyTranslation.Item("mnuRename")))
        MyRootMenu.Item("mnuRenameMod").Action = "RenameMod"
        MyRootMenu.Item("mnuRenameMod").IconSrc = "../../../Styles/Images/Icon16x/Rename.png"

        MyRootMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuAddMod", m_MyTranslation.Item("mnuAddModality")))
        MyRootMenu.Item("mnuAddMod").Action = "AddNewMod"
        MyRootMenu.Item("mnuAddMod").IconSrc = "../../../Styles/Images/Icon16x/Insert.png"

        MyRootMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDelMod", m_MyTranslation.Item("mnuRemove")))
        MyRootMenu.Item("mnuDelMod").Action = "DeleteMod"
        MyRootMenu.Item("mnuDelMod").IconSrc = "../../../Styles/Images/Icon16x/Clear.png"


        'Init vars
        m_strContextualMenu &= ControlChars.NewLine & MyRootMenu.GetJSMenu(False)

    End Sub
#End Region

#Region " Methods and properties list "

    ''' <summary>
    ''' Get or set the global script
    ''' </summary>
    Public Property GlobalScript() As String
        Get
            ' InitForm reads this value only in open mode, where it becomes the textarea content.
            Return m_strGlobalScript
        End Get
        Set(ByVal Value As String)
            m_strGlobalScript = Value
        End Set
    End Property

    ''' <summary>
    ''' Get or set whether the question is a calculated question
    ''' </summary>
    Public Property IsCalculatedQuestion() As Boolean
        Get
            Return m_isCalculatedQuestion
        End Get
        Set(ByVal Value As Boolean)
            m_isCalculatedQuestion = Value
        End Set
    End Property

    ''' <summary>
    ''' Get or set whether the script is closed
    ''' </summary>
    Public Property IsClosed() As Boolean
        Get
            ' InitForm uses this value to choose between the per-response closed layout and the
            ' single-script open layout.
            Return m_IsClosed
        End Get
        Set(ByVal Value As Boolean)
            m_IsClosed = Value
        End Set
    End Property
    ''' <summary>
    ''' Get or set the responses 
    ''' </summary>
    Public Property Responses() As IResponseOfCalculatedQuestionCollection
        Get
            Return m_MyResponses
        End Get
        Set(ByVal Value As IResponseOfCalculatedQuestionCollection)
            m_MyResponses = Value
        End Set
    End Property
#End Region
End Class
