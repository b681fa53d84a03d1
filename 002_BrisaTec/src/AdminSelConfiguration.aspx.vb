Imports SyvonixUsers
Imports SyvonixCommon
Imports System

''' <summary>
''' The configuration selection page builds a client-side context menu script and sets a CSS display
''' value for each admin section from the current user's right.
''' </summary>
Public Class AdminSelConfiguration
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance

    Protected m_strContextualMenu As String = ""
    ''' <summary>
    ''' Icon file name for the recycle bin entry; this code never changes it.
    ''' </summary>
    Protected m_strBinIcon As String = "EmptyBin.png"

    ''' <summary>
    ''' Each section field holds a CSS display value. It stays "none" (hidden) until Page_Load sets
    ''' "block" for a visible Administration item.
    ''' </summary>
    Protected m_strReport As String = "none"
    Protected m_strStats As String = "none"
    Protected m_strEventViewer As String = "none"
    Protected m_strServers As String = "none"
    Protected m_strServices As String = "none"
    Protected m_strSessions As String = "none"
    Protected m_strDatabases As String = "none"
    Protected m_strStorageAndLinks As String = "none"
    Protected m_strLanguages As String = "none"
    Protected m_strEmails As String = "none"
    Protected m_strTasks As String = "none"
    Protected m_strPlugIns As String = "none"
    Protected m_strLicence As String = "none"
    Protected m_strBin As String = "none"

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
        ' The script is built in order: menu stylesheet and hover setting, then the MyContextMenu
        ' variable, then the menu definition from GetContextualMenu. That definition names
        ' MyContextMenu, so it has to come after the variable.
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"

        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"
        GetContextualMenu()

        With AppContext.GetRight.Administration
            If .Item("Report").Visible Then
                m_strReport = "block"
            End If
            If .Item("Stats").Visible Then
                m_strStats = "block"
            End If
            If .Item("EventViewer").Visible Then
                m_strEventViewer = "block"
            End If
            If .Item("Servers").Visible Then
                m_strServers = "block"
            End If
            If .Item("Services").Visible Then
                m_strServices = "block"
            End If
            If .Item("Sessions").Visible Then
                m_strSessions = "block"
            End If
            If .Item("EventViewer").Visible Then
                m_strEventViewer = "block"
            End If
            ' The databases section is shown only when the right allows it and the data layer runs
            ' on the Access provider. With SQL Server it stays hidden.
            If .Item("Databases").Visible AndAlso SyvonixDAL.QueryFactory.GetQuery.Provider = SyvonixDAL.Query.eProvider.AccessProvider Then
                m_strDatabases = "block"
            End If
            If .Item("StorageLnk").Visible Then
                m_strStorageAndLinks = "block"
            End If
            If .Item("Languages").Visible Then
                m_strLanguages = "block"
            End If
            If .Item("Emails").Visible Then
                m_strEmails = "block"
            End If
            If .Item("AdminScheduledTasks").Visible Then
                m_strTasks = "block"
            End If
            If .Item("PlugIns").Visible Then
                m_strPlugIns = "block"
            End If
            If .Item("Licence").Visible Then
                m_strLicence = "block"
            End If
            If .Item("RecycleBin").Visible Then
                m_strBin = "block"
            End If
        End With

    End Sub

    ''' <summary>
    ''' Builds a root menu with one translated Display item bound to the DisplaySelection script
    ''' function. The generated script is added after the MenuBar declaration.
    ''' </summary>
    Private Sub GetContextualMenu()
        Dim oJSMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")
        oJSMenu.MenuBarName = "MyContextMenu"
        oJSMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDisplay", m_MyTranslation.Item("mnuDisplay")))
        oJSMenu.Item("mnuDisplay").Action = "DisplaySelection"
        m_strContextualMenu &= oJSMenu.GetJSMenu(False)
    End Sub

End Class
