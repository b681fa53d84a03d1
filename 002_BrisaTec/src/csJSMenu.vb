''' <summary>
''' Models a menu tree whose nodes render themselves as JavaScript that builds client-side menu
''' objects, and as HTML toolbar cells. Add stores children in parallel item and name arrays, and
''' GetJSMenu and GetJSToolBar walk the tree depth first, each node emitting its own code before its
''' children's. Text properties are stored already wrapped in double quotes, so they drop straight
''' into the generated script as string literals, while Action and IconSrc start as the bare word
''' null. Names are used as JavaScript variable names.
''' </summary>
Public Class csJSMenu
#Region "Declarations"
	Private m_strMenuBarName As String = ""
	Private m_strName As String = ""
	Private m_strCaption As String = ""
	Private m_eMenuType As eItemMenu
	''' <summary>
	''' Emitted unquoted, so it holds a function reference or null; the toolbar adds () to call it.
	''' </summary>
	Private m_strFunction As String = "null"
	Private m_strToolBarFunction As String = ""
	Private m_strIconSrc As String = "null"
	Private m_strToolTipText As String = ""
	Private m_strMnemonic As String = ""
	Private m_strShortCut As String = ""
	Private m_isDisabled As Boolean = False
	Private m_isChecked As Boolean = False
	Private m_isContentSubMenu As Boolean = False
	Private m_strGroupName As String = ""
	Private m_isInToolBar As Boolean = False
	Private m_arrItem() As csJSMenu
	Private m_arrItemName() As String
	''' <summary>
	''' Index of the last child, or -1 when there are none; ItemCount returns this index, not the
	''' count.
	''' </summary>
	Private m_nItemCount As Integer = -1
#End Region
#Region "Constructors"
	''' <summary>
	''' Leaves the type at its default, Menu (0), and every text field at its initial value.
	''' </summary>
	Public Sub New()
	End Sub

	Public Sub New(ByVal Type As eItemMenu, Optional ByVal Name As String = "", Optional ByVal Caption As String = "")
		m_eMenuType = Type
		m_strName = Name
		' Quoted here the same way as in the Caption setter.
		m_strCaption = """" & Caption & """"
		m_nItemCount = -1
	End Sub
#End Region
	Public Enum eItemMenu
		Menu = 0
		Item = 1
		CheckBox = 2
		Radio = 3
		Separator = -1
	End Enum
#Region "Methods"
	''' <summary>
	''' Each call copies both arrays into ones a slot larger and records the child's name as it is
	''' at that moment, so renaming the child later does not update lookups by name.
	''' </summary>
	Public Sub Add(ByVal Item As csJSMenu)
		m_nItemCount += 1
		ReDim Preserve m_arrItem(m_nItemCount)
		ReDim Preserve m_arrItemName(m_nItemCount)
		m_arrItem(m_nItemCount) = Item
		m_arrItemName(m_nItemCount) = Item.Name
	End Sub

	Public Function GetJSMenu(Optional ByVal isSubMenu As Boolean = False) As String
		Dim jsMenu As String = String.Empty
		Dim Cpt As Integer = 0
		Dim prefix As String = String.Empty

		' With isSubMenu set, every variable name gets the sb prefix, the menu bar's name
		' included, and the flag is passed to all children so the whole tree shares it.
		If isSubMenu Then prefix = "sb"

		'Set the menubar / MenuItem
		Select Case m_eMenuType
			Case eItemMenu.Menu
				jsMenu = "var " & prefix & m_strName & "=new Menu();" & vbCrLf
			Case eItemMenu.Item
				jsMenu = "var " & prefix & m_strName & "=new MenuItem("
				jsMenu &= m_strCaption & "," & _
						m_strFunction & "," & m_strIconSrc & ");" & vbCrLf
			Case eItemMenu.Radio
				jsMenu = "var " & prefix & m_strName & "=new RadioButtonMenuItem("
				jsMenu &= m_strCaption & "," & m_isChecked.ToString.ToLower & "," & m_strGroupName & "," & m_strFunction & ");" & vbCrLf
			Case eItemMenu.CheckBox
				jsMenu = "var " & prefix & m_strName & "=new CheckBoxMenuItem("
				jsMenu &= m_strCaption & "," & m_isChecked.ToString.ToLower & "," & m_strFunction & ");" & vbCrLf
			Case eItemMenu.Separator
				' An unnamed separator is renamed MySep for good, so all unnamed separators reuse
				' that variable, each declared just before it is added.
				If m_strName = "" Then m_strName = "MySep"
				jsMenu = "var " & prefix & m_strName & "=new MenuSeparator();" & vbCrLf
		End Select
		'Set the common properties
		If m_eMenuType <> csJSMenu.eItemMenu.Menu Then
			If m_isDisabled Then 'Desactivate or active the menu or menubutton or menuItem
				jsMenu &= vbTab & prefix & Name & ".disabled=true;" & vbCrLf
			End If
			If m_strToolTipText <> "" Then 'the toolTipText
				jsMenu &= vbTab & prefix & Name & ".toolTip =" & m_strToolTipText & ";" & vbCrLf
			End If
			If m_strMnemonic <> "" Then 'the MenuItem'Mnemonic 
				jsMenu &= vbTab & prefix & Name & ".mnemonic='" & m_strMnemonic & "';" & vbCrLf
			End If
			If m_strShortCut <> "" Then 'the MenuItem shortcut 
				' ShortCut is already quoted by its setter; Mnemonic is not, which is why it is
				' wrapped in single quotes above.
				jsMenu &= vbTab & prefix & Name & ".shortcut=" & ShortCut & ";" & vbCrLf
			End If
		End If
		If m_nItemCount = -1 Then 'no item menu => OUT
			Return jsMenu
		End If
		'Treat the item of current menu
		For Cpt = 0 To m_nItemCount
			jsMenu &= m_arrItem(Cpt).GetJSMenu(isSubMenu)
			' Child items are added to this node's variable; child menus are not, because each
			' attaches itself to its own MenuBarName. Example: menu File on bar Bar with item Open
			' yields var File=new Menu(), var Open=new MenuItem("Open",null,null), File.add(Open),
			' then Bar.add(MyMenu= new MenuButton("File",File)).
			If m_arrItem(Cpt).Type <> eItemMenu.Menu Then
				jsMenu &= vbTab & prefix & m_strName & ".add(" & prefix & m_arrItem(Cpt).Name & ");" & vbCrLf
			End If
		Next
		If m_eMenuType = eItemMenu.Menu Then
			' A menu holding a submenu is registered as a MenuItem that takes the menu as its last
			' argument; in the sb tree it becomes a MenuButton like any other menu.
			If m_isContentSubMenu And Not isSubMenu Then
				jsMenu &= vbTab & prefix & m_strMenuBarName & ".add(MyMenu= new MenuItem(" & m_strCaption & "," & m_strFunction & "," & m_strIconSrc & "," & prefix & m_strName & "));" & vbCrLf
			Else
				jsMenu &= vbTab & prefix & m_strMenuBarName & ".add(MyMenu= new MenuButton(" & m_strCaption & "," & prefix & m_strName & "));" & vbCrLf
			End If
			' MyMenu is a single script variable reassigned by each add, so these lines must come
			' right after the add above.
			If m_isDisabled Then 'Desactivate or active the menu or menubutton or menuItem
				jsMenu &= vbTab & "MyMenu.disabled=true;" & vbCrLf
			End If
			If m_strToolTipText <> "" Then 'the toolTipText
				jsMenu &= vbTab & "MyMenu.toolTip =" & m_strToolTipText & ";" & vbCrLf
			End If
			If m_strMnemonic <> "" Then 'the MenuItem'Mnemonic 
				jsMenu &= vbTab & "MyMenu.mnemonic='" & m_strMnemonic & "';" & vbCrLf
			End If
			If m_strShortCut <> "" Then 'the MenuItem shortcut 
				jsMenu &= vbTab & "MyMenu.shortcut=" & ShortCut & ";" & vbCrLf
			End If
		End If
		Return jsMenu
	End Function

	Public Function GetJSToolBar() As String
		Dim nCpt As Integer = 0
		Dim jsTB As String = String.Empty
		Dim isDisable As String = String.Empty
		Dim strOnClick As String = String.Empty

		' Only flagged nodes get a cell, but the children below are visited whether or not this
		' node is in the toolbar.
		If m_isInToolBar Then
			If m_eMenuType = csJSMenu.eItemMenu.Separator Then
				jsTB = vbTab & "<td class=""ToolBarSeparator"" width=""1px"">&nbsp;</td>" & vbCrLf
			Else
				If m_isDisabled Then isDisable = " disabled cooldisabled=""true"""
				If m_isContentSubMenu Then
					strOnClick = ""
				Else
					' ActionOnToolBar is written as given, while Action is treated as a function
					' name and called with no arguments.
					If m_strToolBarFunction = "" Then
						strOnClick = "onclick=""" & m_strFunction & "();"""
					Else
						strOnClick = "onclick=""" & m_strToolBarFunction & ";"""
					End If
				End If

				' The tooltip and icon already carry quotes from their setters.
				jsTB = vbTab & "<td id=""tb_" & m_strName & """ width=""21px"" " & strOnClick & " class=""coolButton""" & isDisable & " title=" & m_strToolTipText & "><img src=" & m_strIconSrc & " width=""16px"" height=""16px""></td>" & vbCrLf
				If m_isContentSubMenu Then
					' The arrow cell opens the sb variable, so the script from GetJSMenu(True)
					' must also be on the page.
					jsTB &= "<td style=""font-family:Webdings;font-size:7pt"" valign=""bottom"" onclick=""PopupSubMenuOf(sb" & m_strName & ");"" class=""coolButton""" & isDisable & " width=""1px"">6</td>"
				End If
			End If
		End If

		If m_nItemCount <> -1 Then
			For nCpt = 0 To m_nItemCount
				jsTB &= m_arrItem(nCpt).GetJSToolBar
			Next nCpt
		End If
		Return jsTB
	End Function
#End Region
#Region "Properties"
	''' <summary>
	''' Returns the last index, so a node with three children reports 2.
	''' </summary>
	Public ReadOnly Property ItemCount() As Integer
		Get
			Return m_nItemCount
		End Get
	End Property
	Public Property MenuBarName() As String
		Get
			Return m_strMenuBarName
		End Get
		Set(ByVal Value As String)
			m_strMenuBarName = Value
		End Set
	End Property
	''' <summary>
	''' The getter returns the quoted form, so copying Caption from one node to another adds a
	''' second pair of quotes.
	''' </summary>
	Public Property Caption() As String
		Get
			Return m_strCaption
		End Get
		Set(ByVal Value As String)
			m_strCaption = """" & Value & """"
		End Set
	End Property
	Public Property Name() As String
		Get
			Return m_strName
		End Get
		Set(ByVal Value As String)
			m_strName = Value
		End Set
	End Property
	Public Property Type() As eItemMenu
		Get
			Return m_eMenuType
		End Get
		Set(ByVal Value As eItemMenu)
			m_eMenuType = Value
		End Set
	End Property
	Public Property Action() As String
		Get
			Return m_strFunction
		End Get
		Set(ByVal Value As String)
			m_strFunction = Value
		End Set
	End Property
	Public Property ActionOnToolBar() As String
		Get
			Return m_strToolBarFunction
		End Get
		Set(ByVal Value As String)
			m_strToolBarFunction = Value
		End Set
	End Property
	''' <summary>
	''' The index is 0-based, up to ItemCount; setting replaces the item but not its recorded name.
	''' </summary>
	Default Public Property Item(ByVal index As Integer) As csJSMenu
		Get
			Return m_arrItem(index)
		End Get
		Set(ByVal Value As csJSMenu)
			m_arrItem(index) = Value
		End Set
	End Property
	''' <summary>
	''' Finds the first child whose name matches the one Add recorded; reading returns Nothing and
	''' writing does nothing when there is no match or no children.
	''' </summary>
	Default Public Property Item(ByVal Name As String) As csJSMenu
		Get
			If m_arrItemName Is Nothing Then Return Nothing
			Dim nIndex As Integer = Array.IndexOf(m_arrItemName, Name)
			If nIndex <> -1 Then
				Return m_arrItem(nIndex)
			Else
				Return Nothing
			End If
		End Get
		Set(ByVal Value As csJSMenu)
			If m_arrItemName Is Nothing Then Exit Property
			Dim nIndex As Integer = Array.IndexOf(m_arrItemName, Name)
			If nIndex <> -1 Then
				m_arrItem(nIndex) = Value
			End If
		End Set
	End Property
	Public Property IconSrc() As String
		Get
			Return m_strIconSrc
		End Get
		Set(ByVal Value As String)
			m_strIconSrc = """" & Value & """"
		End Set
	End Property
	Public Property ToolTipText() As String
		Get
			Return m_strToolTipText
		End Get
		Set(ByVal Value As String)
			m_strToolTipText = """" & Value & """"
		End Set
	End Property
	Public Property isDisabled() As Boolean
		Get
			Return m_isDisabled
		End Get
		Set(ByVal Value As Boolean)
			m_isDisabled = Value
		End Set
	End Property
	Public Property GroupName() As String
		Get
			Return m_strGroupName
		End Get
		Set(ByVal Value As String)
			m_strGroupName = """" & Value & """"
		End Set
	End Property
	Public Property Checked() As Boolean
		Get
			Return m_isChecked
		End Get
		Set(ByVal Value As Boolean)
			m_isChecked = Value
		End Set
	End Property
	Public Property Mnemonic() As String
		Get
			Return m_strMnemonic
		End Get
		Set(ByVal Value As String)
			m_strMnemonic = Value
		End Set
	End Property
	Public Property ShortCut() As String
		Get
			Return m_strShortCut
		End Get
		Set(ByVal Value As String)
			m_strShortCut = """" & Value & """"
		End Set
	End Property
	Public Property IsInToolBar() As Boolean
		Get
			Return m_isInToolBar
		End Get
		Set(ByVal Value As Boolean)
			m_isInToolBar = Value
		End Set
	End Property
	Public Property isContentSubMenu() As Boolean
		Get
			Return m_isContentSubMenu
		End Get
		Set(ByVal Value As Boolean)
			m_isContentSubMenu = Value
		End Set
	End Property
#End Region

End Class
