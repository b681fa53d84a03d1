' Builds the JavaScript menu bar for a survey page from the AV_Menus table, adds plug-in entries
' to it, and can also build a fixed profile context menu. The constructor that takes a survey id
' runs InitMenus, which walks the menu rows in MenuOrder and hands each to AddMenu (top-level) or
' AddMenuItem (child). Both append csJSMenu objects to the shared m_arrJsMenu array, whose last
' filled slot is the menu that receives new items. AddMenuItem reads ahead on the same data reader
' to collect submenu children and then dispatches the next row itself, so the reader's position is
' state shared across these methods. Rows flagged as plug-ins are expanded by AddMenuOfPlugIn,
' which also accumulates the JavaScript registration code returned by GetPlugInCreationString.
Imports SyvonixAnalysisBase
Imports SyvonixAnalysis
Imports AdoHelper

Public Class csMenu
    ''' <summary>
    ''' Top-level menus in load order, grown one slot at a time by AddMenu; the slot at m_nMenuCount
    ''' - 1 is the menu that receives every item, plug-in and separator added afterwards.
    ''' </summary>
    Private m_arrJsMenu() As csJSMenu
    ''' <summary>
    ''' Number of filled slots in m_arrJsMenu; 0 means no top-level menu has been added yet.
    ''' </summary>
    Private m_nMenuCount As Integer = 0
    ''' <summary>
    ''' Survey id used by the AccessType 2 and 4 plug-in filters; it stays 0 when the parameterless
    ''' constructor is used.
    ''' </summary>
    Private m_nSurveyId As Integer = 0
    ''' <summary>
    ''' Name of the most recent top-level menu, taken from AddMenu's return value and used as the
    ''' MenuBarName of submenu containers.
    ''' </summary>
    Private m_strLastestMenuName As String = String.Empty
    ''' <summary>
    ''' JavaScript statements that register each plug-in, one line per plug-in, appended by
    ''' AddMenuOfPlugIn over the whole load.
    ''' </summary>
    Private m_strPlugInCreationString As String = String.Empty
    ''' <summary>
    ''' Starts as demo and is replaced in InitMenus before any row is processed; plug-in entries are
    ''' added only when it is eValid.
    ''' </summary>
    Private m_nLicenceState As SyvonixCommon.eLicenceState = SyvonixCommon.eLicenceState.eDemo

    ''' <summary>
    ''' Context objects are captured once when the instance is created; the user's LanguageId and
    ''' GroupId feed the plug-in query.
    ''' </summary>
    Private m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser
    Private m_MyRight As SyvonixUsers.Right = SyvonixCommon.AppContext.GetRight
    Private m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance
    Private m_MyLanguageCollection As SyvonixCommon.ILanguageCollection = SyvonixCommon.LanguageFactory.GetLanguageCollection
    Private m_MyQuery As SyvonixDAL.Query = SyvonixDAL.QueryFactory.GetQuery

    ''' <summary>
    ''' Stays Nothing unless the menu query returns no reader.
    ''' </summary>
    Private m_MyError As csError = Nothing

    'Contructor
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Loads the whole menu structure immediately; the parameterless constructor leaves the
    ''' instance with no menus and an empty plug-in string.
    ''' </summary>
    Public Sub New(ByVal SurveyId As Integer)
        m_nSurveyId = SurveyId
        InitMenus()
    End Sub

    Private Sub InitMenus()
        'Get the current Licence
        Dim MyLicense As SyvonixCommon.ILicense = SyvonixCommon.LicenseFactory.GetLicense
        ' Read first because AddMenuOfPlugIn, which is called during the loop below, checks this
        ' state.
        m_nLicenceState = MyLicense.GetState

        '1. Construct the Menu Bar of the Header Frame
        Dim strSQL As String = "SELECT * from AV_Menus ORDER BY AV_Menus.MenuOrder"
        Dim DBReader As IDataReader = m_MyQuery.GetReader(strSQL)
        ' A missing reader is recorded in m_MyError with the query's last exception, and loading
        ' stops with zero menus.
        If IsNothing(DBReader) Then
            m_MyError = New csError(m_MyQuery.LastException, "", "", "", csError.eCustomError.e_No_Error)
            Exit Sub
        End If
        ' Rows arrive sorted by MenuOrder, so each child row must follow its parent menu, since
        ' every non-top-level row is attached to the latest menu. AddMenuItem may consume further
        ' rows from this same reader, so this loop resumes after whatever it read.
        Do While DBReader.Read
            ' ParentId 0 marks a top-level menu; any other value makes the row an item of the
            ' latest menu.
            If DBReader.Item("ParentId") = 0 Then
                If isShowMenu(DBReader) Then
                    '=> It's a menu
                    m_strLastestMenuName = AddMenu(DBReader)
                End If
            Else
                '=> A item in the menu
                If isShowMenu(DBReader) Then
                    Call AddMenuItem(DBReader)
                Else
                    ' isShowMenu rejects every plug-in row, so plug-in placeholders are expanded
                    ' here; rows hidden for any other reason are dropped.
                    If GetBoolean(DBReader.Item("AsPlugIn")) Then Call AddMenuOfPlugIn(DBReader)
                End If
            End If
        Loop
        ' Closed only here, after any nested reads by AddMenuItem have also finished.
        DBReader.Close()
    End Sub

    '2. Add the Checked PlugIns =================================================================================================================
    Private Sub AddMenuOfPlugIn(ByRef oReader As IDataReader)
        'Compare the format date with the PlugIn list
        If m_nLicenceState = SyvonixCommon.eLicenceState.eValid Then
            ' Expands one placeholder row into the plug-ins whose DisplayOnMenu equals its Name. A
            ' plug-in must be translated into the user's language or not at all, and must be
            ' neither deleted nor disabled. It must also pass its access type: 1 for everyone, 2
            ' for this survey, 3 for the user's group, 4 for that group and survey together.
            Dim strSQL As String = "SELECT AV_PlugIns.*, AV_PlugIn_Translation.LanguageId, AV_PlugIn_Translation.MenuTranslation, AV_PlugIn_Translation.MenuToolTip, AV_GroupSurveyPlugIn.GroupId, AV_GroupSurveyPlugIn.SurveyId " _
                                 & "FROM (AV_PlugIns LEFT JOIN AV_PlugIn_Translation ON AV_PlugIns.PlugInId = AV_PlugIn_Translation.PlugInId) LEFT JOIN AV_GroupSurveyPlugIn ON AV_PlugIns.PlugInId = AV_GroupSurveyPlugIn.PlugInId " _
                                 & "WHERE(((AV_PlugIn_Translation.LanguageId Is Null) Or (AV_PlugIn_Translation.LanguageId = " & m_MyUser.LanguageId & ")) " _
                                    & "And (AV_PlugIns.DisplayOnMenu='" & SyvonixDAL.Query.FormatString(oReader.Item("Name") & "") & "') " _
                                    & "And (AV_PlugIns.isDeleted = 0) AND (AV_PlugIns.isDisabled=0)) " _
                                    & "AND " _
                                    & "((AV_PlugIns.AccessType=1) " _
                                    & "OR " _
                                    & "(AV_PlugIns.AccessType=2 And AV_GroupSurveyPlugIn.SurveyId=" & m_nSurveyId & ") " _
                                    & "OR " _
                                    & "(AV_PlugIns.AccessType=3 And AV_GroupSurveyPlugIn.GroupId=" & m_MyUser.GroupId & ") " _
                                    & "OR " _
                                    & "(AV_PlugIns.AccessType=4 AND AV_GroupSurveyPlugIn.GroupId=" & m_MyUser.GroupId & " AND AV_GroupSurveyPlugIn.SurveyId=" & m_nSurveyId & ")" _
                                    & ") " _
                                 & "ORDER BY AV_PlugIns.[Order];"

            ' bFound records that at least one plug-in was added and ToolBarFound that any of them
            ' sits on the toolbar; both shape the trailing separator.
            Dim bFound As Boolean = False
            Dim ToolBarFound As Boolean = False
            Dim ReaderPlugIn As IDataReader = m_MyQuery.GetReader(strSQL)
            Dim PlugInDic As New Hashtable
            If Not IsNothing(ReaderPlugIn) Then
                While ReaderPlugIn.Read
                    ' The left joins can return one row per translation or per group/survey
                    ' assignment for the same plug-in, so the Hashtable keeps only the first row
                    ' for each PlugInId in [Order] sequence.
                    If Not PlugInDic.ContainsKey(ReaderPlugIn.Item("PlugInId")) Then
                        'This is not to add twice the PlugInId
                        Dim strTitle As String = ReaderPlugIn.Item("MenuTranslation") & ""
                        ' Appending an empty string turns a DBNull translation into an empty
                        ' string, so an untranslated plug-in falls back to its own name.
                        If strTitle = "" Then strTitle = ReaderPlugIn.Item("name") & ""

                        ' The item name joins the host row's Name and the plug-in id; for example,
                        ' a host named mnuTools with PlugInId 7 gives mnuTools7.
                        Dim MyMenu As New csJSMenu(csJSMenu.eItemMenu.Item, oReader.Item("name") & ReaderPlugIn.Item("PlugInId"), strTitle)
                        With MyMenu
                            If ReaderPlugIn.Item("IconSrc") & "" <> "" Then .IconSrc = ReaderPlugIn.Item("IconSrc")
                            If ReaderPlugIn.Item("MenuTooltip") & "" <> "" Then .ToolTipText = ReaderPlugIn.Item("MenuTooltip")

                            '-------------------------------------------------------------------------------------------------------------------------------
                            Dim strCreationString As String = ReaderPlugIn.Item("PlugInId") & "," & ReaderPlugIn.Item("ViewMode") & "," & IIf(ReaderPlugIn.Item("AlwaysReload"), "true", "false") & "," & IIf(ReaderPlugIn.Item("LoadOnBackground"), "true", "false") & "," & ReaderPlugIn.Item("PopupType") & "," & ReaderPlugIn.Item("WidthOfPopup") & "," & ReaderPlugIn.Item("HeightOfPopup") & "," & ReaderPlugIn.Item("LeftOfPopup") & "," & ReaderPlugIn.Item("TopOfPopup") & ",'" & Replace(ReaderPlugIn.Item("PopupProperties") & "", "'", "\'") & "'"
                            ' The creation arguments are plug-in fields joined by commas in this
                            ' order: PlugInId, ViewMode, AlwaysReload, LoadOnBackground,
                            ' PopupType, then popup width, height, left, top and properties. For
                            ' PlugInId 7, ViewMode 2, AlwaysReload True and LoadOnBackground False
                            ' the string starts 7,2,true,false,. Single quotes in PopupProperties
                            ' are written as \' so the value stays inside its quoted JavaScript
                            ' literal.
                            m_strPlugInCreationString &= "p_wndMain.PlugInHandler.add(new p_wndMain.PlugIn(" & strCreationString & "));" & vbCrLf
                            Dim strAction As String = "p_wndMain.PlugInHandler.display(" & ReaderPlugIn.Item("PlugInId") & ");"
                            ' The menu Action wraps the display call in an anonymous function,
                            ' while the toolbar receives the bare statement.
                            .Action = "function(){" & strAction & "}"
                            .ActionOnToolBar = strAction
                            '-------------------------------------------------------------------------------------------------------------------------------
                        End With

                        ' GetBoolean converts the IsInToolBar column before it is tested.
                        If GetBoolean(ReaderPlugIn.Item("IsInToolBar")) Then
                            MyMenu.IsInToolBar = True
                            ToolBarFound = True
                        End If

                        ' Appended to the latest top-level menu, so a top-level menu must already
                        ' exist when a plug-in row is met.
                        m_arrJsMenu(m_nMenuCount - 1).Add(MyMenu)
                        bFound = True
                        PlugInDic.Add(ReaderPlugIn.Item("PlugInId"), True)
                    End If
                End While
            End If
            ' A separator follows the plug-in group only when something was added, and it goes on
            ' the toolbar if any plug-in of the group does.
            If bFound = True Then
                'Add a separator after
                Dim MyMenu As New csJSMenu(csJSMenu.eItemMenu.Separator, "", "")
                MyMenu.IsInToolBar = ToolBarFound
                m_arrJsMenu(m_nMenuCount - 1).Add(MyMenu)
            End If
        End If
    End Sub
    '============================================================================================================================================
    Private Function AddMenu(ByRef oReader As IDataReader) As String
        ' ReDim Preserve grows the array by exactly one slot and keeps the earlier menus; with
        ' m_nMenuCount at 2 the array becomes indices 0 to 2, and the new menu goes in slot 2.
        ReDim Preserve m_arrJsMenu(m_nMenuCount)
        ' The caption is the translation of the row's TranslationKey; the bar name MyMenuBar is
        ' shared by all top-level menus.
        m_arrJsMenu(m_nMenuCount) = New csJSMenu(csJSMenu.eItemMenu.Menu, oReader.Item("Name"), m_MyTranslation.Item(oReader.Item("TranslationKey")))
        With m_arrJsMenu(m_nMenuCount)
            .MenuBarName = "MyMenuBar"
            .Checked = oReader.Item("isChecked")
            .isDisabled = oReader.Item("isDisabled")
            .Mnemonic = oReader("Mnemonic") & ""
        End With
        m_nMenuCount += 1
        ' The returned Name becomes m_strLastestMenuName in the caller.
        Return oReader.Item("Name")
    End Function

    ''' <summary>
    ''' Adds one child row to the latest menu. If the row is a submenu container, it first collects
    ''' the following rows whose ParentId equals the container's MenuOrder, so sub items point at
    ''' their container by MenuOrder.
    ''' </summary>
    Private Sub AddMenuItem(ByRef oReader As IDataReader)
        '=> Create the Item Menu object
        Dim MyMenu As csJSMenu = GetItemMenuWithReader(oReader)
        Dim bFound As Boolean = False
        Dim bHasRow As Boolean = False
        ' Read before the look-ahead moves the reader off this row.
        Dim bAddSeparatorAfter As Boolean = GetBoolean(oReader.Item("AddSeparatorAfter"))

        '------------------------------------------------------------------------------------------------------------------
        'For this case
        'A menu is a item menu which contains sub item menu
        '------------------------------------------------------------------------------------------------------------------
        If oReader.Item("isContainSubMenu") Then
            Dim nMenuOrder As Integer = oReader.Item("MenuOrder")
            ' Advances the shared reader; from here oReader holds a candidate child, not the
            ' container row.
            bHasRow = oReader.Read()
            'Search the sub items
            Do While bHasRow AndAlso nMenuOrder = oReader.Item("ParentId")
                ' Each child starts accepted and is dropped only when its name matches an item
                ' whose Analyse right is NoAccess.
                Dim bAdd As Boolean = True

                With m_MyRight
                    'Option Profile menu only for Admin
                    If .Analyse.Item("Profiles").Level = SyvonixUsers.Right.eLevel.eLevel_NoAccess _
                    And (oReader.Item("Name") & "" = "mnuSaveProfile") Then bAdd = False

                    'Option Save to Portfolio only for authorized User
                    If .Analyse.Item("Portfolio").Level = SyvonixUsers.Right.eLevel.eLevel_NoAccess _
                    And (oReader.Item("Name") & "" = "mnuSaveToPortFolio") Then bAdd = False

                    If bAdd Then
                        MyMenu.Add(GetItemMenuWithReader(oReader))
                        If GetBoolean(oReader.Item("AddSeparatorAfter")) Then
                            MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
                            ' The separator takes the toolbar flag of the child just before it,
                            ' addressed as ItemCount and ItemCount - 1 of the container.
                            MyMenu(MyMenu.ItemCount).IsInToolBar = MyMenu(MyMenu.ItemCount - 1).IsInToolBar
                        End If
                    End If

                End With

                bHasRow = oReader.Read()
                ' bFound marks that at least one row was consumed past the container, which
                ' decides whether the leftover row is dispatched below.
                bFound = True
            Loop

            ' The container is tied to the latest top-level menu name and flagged as holding a
            ' submenu, the same pairing GetProfileMenu uses for its nested menus.
            MyMenu.MenuBarName = m_strLastestMenuName
            MyMenu.isContentSubMenu = True
        End If
        ' Appended only after its children are gathered, so the container enters the top-level
        ' menu with its whole submenu.
        m_arrJsMenu(m_nMenuCount - 1).Add(MyMenu)
        If bAddSeparatorAfter Then
            m_arrJsMenu(m_nMenuCount - 1).Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
            ' This separator copies the toolbar flag of the item it follows.
            m_arrJsMenu(m_nMenuCount - 1).Item(m_arrJsMenu(m_nMenuCount - 1).ItemCount).IsInToolBar = MyMenu.IsInToolBar
        End If

        '------------------------------------------------------------------------------------------------------------------
        'The reader is after the end of the Item Menu.
        'Check if this item is a new menu.
        'Add the new menu or the item menu.
        '------------------------------------------------------------------------------------------------------------------
        If bFound And bHasRow Then
            ' The look-ahead left the reader on a row that does not belong to the container, and
            ' the next Read in InitMenus would move past it. It is therefore dispatched here with
            ' the same rules as InitMenus, recursively when it is another item. Example: a
            ' container with MenuOrder 30 and children with ParentId 30, followed by a row with
            ' ParentId 0, which is added here as a new top-level menu.
            If oReader.Item("ParentId") = 0 Then
                'If it's a checked PlugIn then don't add that menu
                If isShowMenu(oReader) Then m_strLastestMenuName = AddMenu(oReader)
            Else
                'A Item Menu
                'If it's a checked PlugIn then don't add that menu
                If isShowMenu(oReader) Then
                    Call AddMenuItem(oReader)
                Else
                    If GetBoolean(oReader.Item("AsPlugIn")) Then
                        Call AddMenuOfPlugIn(oReader)
                    End If
                End If
            End If
        End If
    End Sub
    
    ''' <summary>
    ''' Maps one menu row to a csJSMenu. MenuType selects the kind of entry, and optional text
    ''' fields are set only when they are non-empty after appending an empty string turns DBNull
    ''' into one.
    ''' </summary>
    Private Function GetItemMenuWithReader(ByRef oReader As IDataReader) As csJSMenu
        Dim MyMenu As New csJSMenu(oReader.Item("MenuType"), "", "")
        With MyMenu
            .Name = oReader.Item("Name") & ""
            If oReader.Item("TranslationKey") & "" <> "" Then
                ' Caption and tooltip come from translation keys rather than raw column text.
                .Caption = m_MyTranslation.Item(oReader.Item("TranslationKey"))
            End If
            If oReader.Item("Action") & "" <> "" Then
                .Action = oReader.Item("Action")
            End If
            If oReader.Item("Shortcut") & "" <> "" Then
                .ShortCut = oReader.Item("Shortcut")
            End If
            If oReader.Item("IconSrc") & "" <> "" Then
                .IconSrc = oReader.Item("IconSrc")
            End If
            If oReader.Item("ToolTipTransKey") & "" <> "" Then
                .ToolTipText = m_MyTranslation.Item(oReader.Item("ToolTipTransKey"))
            End If
            .Checked = oReader.Item("isChecked")
            .isDisabled = oReader.Item("isDisabled")
            .IsInToolBar = oReader.Item("isInToolBar")
            .Mnemonic = oReader("Mnemonic") & ""
        End With
        Return MyMenu
    End Function

    ''' <summary>
    ''' Returns False at the first matching rule: admin-only rows for users without visible
    ''' Administration rights, named items whose Analyse right is NoAccess or not visible, help and
    ''' feedback entries whose application setting is empty, and every plug-in row. Any other row
    ''' returns True.
    ''' </summary>
    Private Function isShowMenu(ByRef oReader As IDataReader) As Boolean
        Dim mRight As SyvonixUsers.Right = SyvonixCommon.AppContext.GetRight
        ' isAdminOnly is compared with -1, the numeric value of True in Visual Basic.
        If (oReader.Item("isAdminOnly") = -1 And Not mRight.Administration("Administration").Visible) Then
            Return False
        ElseIf (mRight.Analyse("CalculatedQuestion").Level = SyvonixUsers.Right.eLevel.eLevel_NoAccess And (oReader.Item("Name") & "" = "mnuCreateVariable")) Then
            Return False
        ElseIf (mRight.Analyse("SubPopulation").Level = SyvonixUsers.Right.eLevel.eLevel_NoAccess And (oReader.Item("Name") & "" = "mnuCreateSubPop")) Then
            Return False
        ElseIf (mRight.Analyse("TabStyle").Level = SyvonixUsers.Right.eLevel.eLevel_NoAccess And (oReader.Item("Name") & "" = "mnuTabStyle")) Then
            Return False

        ElseIf Not mRight.Analyse("ScheduledTasks").Visible And (oReader.Item("Name") & "" = "mnuViewTasksScheduler") Then
            Return False
        ElseIf (oReader.Item("Name") & "" = "mnuUserComment") And AppSettings.Item(SyvonixCommon.AppSettings.eKey.eUserComment) = "" Then
            Return False
        ElseIf (oReader.Item("Name") & "" = "mnuFAQ") And AppSettings.Item(SyvonixCommon.AppSettings.eKey.eFAQUrl) = "" Then
            Return False
        ElseIf (oReader.Item("Name") & "" = "mnuDownloadCenter") And AppSettings.Item(SyvonixCommon.AppSettings.eKey.eDownloadCenterKey) = "" Then
            Return False
        ElseIf (oReader.Item("Name") & "" = "mnuShowHelp") And AppSettings.Item(SyvonixCommon.AppSettings.eKey.eUserGuideUrl) = "" Then
            Return False
        ElseIf GetBoolean(oReader.Item("AsPlugIn")) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Counts top-level menus only, not their items.
    ''' </summary>
    Public ReadOnly Property MenuCount() As Integer
        Get
            Return m_nMenuCount
        End Get
    End Property

    ''' <summary>
    ''' Searches the loaded menus by Name one by one; the getter returns Nothing when no name
    ''' matches, and the setter then changes nothing.
    ''' </summary>
    Default Public Property GetMenu(ByVal Name As String) As csJSMenu
        Get
            For i As Integer = 0 To UBound(m_arrJsMenu)
                If m_arrJsMenu(i).Name = Name Then
                    Return m_arrJsMenu(i)
                End If
            Next
            Return Nothing
        End Get
        Set(ByVal Value As csJSMenu)
            For i As Integer = 0 To UBound(m_arrJsMenu)
                If m_arrJsMenu(i).Name = Name Then
                    m_arrJsMenu(i) = Value
                    Exit Property
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Zero-based index in the order the menus were read, from 0 to MenuCount - 1.
    ''' </summary>
    Default Public Property GetMenu(ByVal index As Integer) As csJSMenu
        Get
            Return m_arrJsMenu(index)
        End Get
        Set(ByVal Value As csJSMenu)
            m_arrJsMenu(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' The complete registration script; it is empty when the licence is not valid or no plug-in
    ''' matched.
    ''' </summary>
    Public ReadOnly Property GetPlugInCreationString() As String
        Get
            Return m_strPlugInCreationString
        End Get
    End Property

    ''' <summary>
    ''' Nothing unless the menu query failed in InitMenus.
    ''' </summary>
    Public ReadOnly Property GetError() As csError
        Get
            Return m_MyError
        End Get
    End Property

    ''' <summary>
    ''' Builds the profile context menu without using instance state or the database, shows or hides
    ''' entries according to the current user's Analyse rights, and returns the string from
    ''' GetJSMenu(False). VirtualPath is prefixed to every icon path, so it must lead from the
    ''' calling page to the styles folder.
    ''' </summary>
    Public Shared Function GetProfileMenu(Optional ByVal VirtualPath As String = "../../../") As String
        Dim MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
        'item menu
        Dim menuItem As csJSMenu = New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuItem", "mnuItem")
        ' MyContextMenu is the bar name here; the nested menus below use mnuItem, this menu's own
        ' name, as their MenuBarName.
        menuItem.MenuBarName = "MyContextMenu"
        Dim mRight As SyvonixUsers.Right = SyvonixCommon.AppContext.GetRight
        'mnuSendTo
        Dim MyMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuSendTo", MyTranslation.Item("mnuSendTo"))
        'mnuSendToRows
        MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSendToRows", MyTranslation.Item("mnuRows")))
        ' Each item is looked up by the name passed to its constructor, so the Item key must match
        ' it exactly; captions use separate translation keys, as mnuDelete does with mnuRemove.
        MyMenu.Item("mnuSendToRows").Action = "sendToRows"
        'mnuSendToCols
        If mRight.Analyse.Item("ProfileColumns").Visible Then
            MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSendToCols", MyTranslation.Item("mnuCols")))
            MyMenu.Item("mnuSendToCols").Action = "sendToCols"
            'mnuSendToEdge
            If mRight.Analyse.Item("ProfileEdges").Visible Then
                MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSendToEdges", MyTranslation.Item("mnuEdges")))
                MyMenu.Item("mnuSendToEdges").Action = "sendToEdges"
            End If
        End If

        ' A separator comes before the MyView and Profile entries only when at least one of them
        ' will be added.
        If mRight.Analyse.Item("Profiles").Visible Or mRight.Analyse.Item("MyView").Visible Then
            MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        End If

        If mRight.Analyse.Item("MyView").Visible Then
            MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSendToMyView", MyTranslation.Item("mnuSendToMyView")))
            MyMenu.Item("mnuSendToMyView").Action = "sendToMyView"
            MyMenu.Item("mnuSendToMyView").IconSrc = VirtualPath & "Styles/Images/Icon16x/Find.png"
        End If
        If mRight.Analyse.Item("Profiles").Visible Then
            MyMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSendToProfile", MyTranslation.Item("mnuSendToProfile")))
            MyMenu.Item("mnuSendToProfile").Action = "sendToProfile"
            MyMenu.Item("mnuSendToProfile").IconSrc = VirtualPath & "styles/images/Icon16x/Profiles.png"
        End If
        ' Attached to mnuItem and flagged as a submenu, the same pattern used for MyMenu2 to
        ' MyMenu5.
        MyMenu.MenuBarName = "mnuItem"
        MyMenu.isContentSubMenu = True
        menuItem.Add(MyMenu)
        'mnuSelectAll
        menuItem.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSelectAll", MyTranslation.Item("mnuSelectAll")))
        menuItem.Item("mnuSelectAll").Action = "selectAll"
        menuItem.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        'mnuCut
        menuItem.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuCut", MyTranslation.Item("mnuCut")))
        menuItem.Item("mnuCut").Action = "cutItem"
        menuItem.Item("mnuCut").IconSrc = VirtualPath & "styles/images/Icon16x/Cut.png"
        'mnuCopy
        menuItem.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuCopy", MyTranslation.Item("mnuCopy")))
        menuItem.Item("mnuCopy").Action = "copyItem"
        menuItem.Item("mnuCopy").IconSrc = VirtualPath & "styles/images/Icon16x/Copy.png"
        'mnuPaste
        menuItem.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuPaste", MyTranslation.Item("mnuPaste")))
        menuItem.Item("mnuPaste").Action = "pasteItem"
        menuItem.Item("mnuPaste").IconSrc = VirtualPath & "styles/images/Icon16x/Paste.png"
        'mnuPastePresentation
        menuItem.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuPastePresentation", MyTranslation.Item("mnuPastePresentation")))
        menuItem.Item("mnuPastePresentation").Action = "pastePresentation"
        menuItem.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        'mnuRename
        menuItem.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuRename", MyTranslation.Item("mnuRename")))
        menuItem.Item("mnuRename").Action = "rename"
        menuItem.Item("mnuRename").IconSrc = VirtualPath & "styles/images/Icon16x/Rename.png"
        'mnuDelete
        menuItem.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDelete", MyTranslation.Item("mnuRemove")))
        menuItem.Item("mnuDelete").IconSrc = VirtualPath & "styles/images/Icon16x/Delete.png"
        menuItem.Item("mnuDelete").Action = "remove"
        'mnuRemoveAll
        menuItem.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuClear", MyTranslation.Item("mnuRemoveAll")))
        menuItem.Item("mnuClear").IconSrc = VirtualPath & "styles/images/Icon16x/Clear.png"
        menuItem.Item("mnuClear").Action = "removeAll"
        menuItem.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        'mnuDoGroup
        Dim MyMenu2 As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuGroupModality", MyTranslation.Item("mnuDoGroup"))
        MyMenu2.IconSrc = VirtualPath & "styles/images/Icon16x/DoGroup.png"
        'mnuGroupWithoutDetails
        MyMenu2.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuGroupWithoutDetails", MyTranslation.Item("mnuGroupWithoutDetails")))
        MyMenu2.Item("mnuGroupWithoutDetails").Action = "groupWithoutDetails"
        MyMenu2.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuGroupWithDetails", MyTranslation.Item("mnuGroupWithDetails")))
        MyMenu2.Item("mnuGroupWithDetails").Action = "groupWithDetails"
        MyMenu2.MenuBarName = "mnuItem"
        MyMenu2.isContentSubMenu = True
        menuItem.Add(MyMenu2)
        'mnuDoSplit
        menuItem.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSplit", MyTranslation.Item("mnuSplit")))
        menuItem.Item("mnuSplit").Action = "splitResponses"
        menuItem.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        'mnuCheckedModality
        Dim MyMenu3 As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuCheckedModality", MyTranslation.Item("mnuCheckedUncheckedMod"))
        MyMenu3.IconSrc = VirtualPath & "styles/images/Icon16x/CheckedAll.png"
        'mnuCheckedYes
        MyMenu3.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuCheckedYes", MyTranslation.Item("mnuYes")))
        MyMenu3.Item("mnuCheckedYes").Action = "checkedAll"
        'mnuCheckedNo
        MyMenu3.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuCheckedNo", MyTranslation.Item("mnuNo")))
        MyMenu3.Item("mnuCheckedNo").Action = "uncheckedAll"
        MyMenu3.MenuBarName = "mnuItem"
        MyMenu3.isContentSubMenu = True
        menuItem.Add(MyMenu3)
        'mnuDKNA
        Dim MyMenu4 As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuDKNA", MyTranslation.Item("mnuDKNA"))
        'mnuRemoveDKNA
        MyMenu4.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuRemoveDKNA", MyTranslation.Item("mnuRemoveDKNA")))
        MyMenu4.Item("mnuRemoveDKNA").Action = "removeDKNA"
        'mnuRemoveDK
        MyMenu4.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuRemoveDK", MyTranslation.Item("mnuRemoveDK")))
        MyMenu4.Item("mnuRemoveDK").Action = "removeDK"
        'mnuRemoveNA
        MyMenu4.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuRemoveNA", MyTranslation.Item("mnuRemoveNA")))
        MyMenu4.Item("mnuRemoveNA").Action = "removeNA"
        MyMenu4.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        'mnuAddDKNA
        MyMenu4.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuAddDKNA", MyTranslation.Item("mnuAddDKNA")))
        MyMenu4.Item("mnuAddDKNA").Action = "addDKNA"
        'mnuAddDK
        MyMenu4.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuAddDK", MyTranslation.Item("mnuAddDK")))
        MyMenu4.Item("mnuAddDK").Action = "addDK"
        'mnuAddNA
        MyMenu4.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuAddNA", MyTranslation.Item("mnuAddNA")))
        MyMenu4.Item("mnuAddNA").Action = "addNA"
        MyMenu4.MenuBarName = "mnuItem"
        MyMenu4.isContentSubMenu = True
        menuItem.Add(MyMenu4)

        'Sort
        Dim MyMenu5 As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuSort", MyTranslation.Item("mnuSort"))
        MyMenu5.IconSrc = VirtualPath & "styles/images/Icon16x/Sort.png"
        'mnuSortYes
        MyMenu5.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSortYes", MyTranslation.Item("mnuYes")))
        MyMenu5.Item("mnuSortYes").Action = "sortAll"
        ' Both sort entries share the group name mnuSortType.
        MyMenu5.Item("mnuSortYes").GroupName = "mnuSortType"
        'mnuSortNo
        MyMenu5.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuSortNo", MyTranslation.Item("mnuNo")))
        MyMenu5.Item("mnuSortNo").Action = "unsortAll"
        MyMenu5.Item("mnuSortNo").GroupName = "mnuSortType"
        MyMenu5.MenuBarName = "mnuItem"
        MyMenu5.isContentSubMenu = True
        menuItem.Add(MyMenu5)

        menuItem.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        'mnuAddCalcResponse
        If mRight.Analyse("CalculatedResponse").Visible Then
            'mnuAddCalcResponse
            menuItem.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuAddCalcResponse", MyTranslation.Item("mnuAddCalculatedResponse")))
            ' The add and edit entries for calculated responses both depend on the
            ' CalculatedResponse right being visible.
            menuItem.Item("mnuAddCalcResponse").Action = "addCalcResponse"
            menuItem.Item("mnuAddCalcResponse").IconSrc = VirtualPath & "styles/Images/Icon16x/Calculator.png"
            'mnuEditCalcResp
            menuItem.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuEditCalculatedResponse", MyTranslation.Item("mnuEditCalcResp")))
            menuItem.Item("mnuEditCalculatedResponse").Action = "editCalcResponse"
            menuItem.Item("mnuEditCalculatedResponse").IconSrc = VirtualPath & "styles/Images/Icon16x/Edit.png"
        End If
        'mnuProperties
        menuItem.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuProperties", MyTranslation.Item("mnuProperties")))
        menuItem.Item("mnuProperties").IconSrc = VirtualPath & "styles/images/Icon16x/Settings.png"
        menuItem.Item("mnuProperties").Action = "displayProperties"
        menuItem.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))
        ' Returns the script string for menuItem, to which every entry and nested menu above was
        ' added.
        Return menuItem.GetJSMenu(False)
    End Function

End Class
