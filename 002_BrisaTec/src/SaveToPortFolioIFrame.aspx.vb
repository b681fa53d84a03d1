Imports SyvonixUsers
Imports Analysis
Imports Analysis.Common
Imports Analysis.UserData
Imports Analysis.XTab
Imports SyvonixCommon
Imports SyvonixSurvey

''' <summary>
''' Serves the folder tree of the save-to-portfolio frame: it lists the user's folders, lists one
''' folder's items, or saves an item and then lists that folder again.
''' </summary>
Public Class SaveToPortFolioIFrame
    Inherits System.Web.UI.Page

#Region "Accessible Members"

#Region "Enumerations"
    ''' <summary>
    ''' Only a POST request that carries an "Action" parameter can select Save; every other request
    ''' keeps Load.
    ''' </summary>
    Enum eAction
        ''' <summary>List portfolios</summary>
        Load = 0
        ''' <summary>Save portfolio content (save settings/selections).</summary>
        Save = 1
    End Enum
#End Region

#End Region

#Region "Private members"

#End Region

#Region "Page Components"
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance

    Protected m_MyTranslation As Translation = AppContext.GetTranslation()

    ''' <summary>
    ''' JavaScript text: LoadPortFolio writes a preamble that defines MyContextMenu, then
    ''' CreateContextualMenu appends the menu script that uses it.
    ''' </summary>
    Protected m_strContextualMenu As String = String.Empty
    ''' <summary>
    ''' Only folders whose ApplyTo equals this value, and which the current user created, are
    ''' listed.
    ''' </summary>
    Protected m_nApplyTo As Integer = 0
    ''' <summary>
    ''' 0 means the folder list is shown; a nonzero id shows that folder's items and is the target
    ''' folder when saving.
    ''' </summary>
    Protected m_nFolderId As Integer = 0
    Protected m_nAction As eAction = eAction.Load


    ''' <summary>Error id after validation</summary>
    Protected m_nErrorId As Integer = 0
    ''' <summary>Error description after validation</summary>
    Protected m_strErrorDescription As String = String.Empty

    ''' <summary>
    ''' Holds the physical temp path while the file is written, then the "../.." relative URL the
    ''' page uses.
    ''' </summary>
    Protected m_strXmlFileName As String = String.Empty

    Private AppSettings As AppSettings = AppSettings.GetInstance
    Private m_MyUser As User = AppContext.GetUser()
    ''' <summary>
    ''' This initializer relies on m_MyUser being declared above it, so m_MyUser is already set when
    ''' this one runs.
    ''' </summary>
    Protected m_nUserId As Integer = m_MyUser.Id

    Private Const XML_NAME_ROOT As String = "root"

#End Region

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub


    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

#End Region

#Region "Event Handlers"
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.m_nApplyTo = Request.Params("ApplyTo")
        ' Without a "FolderId" parameter, the folder id stays 0 and the folder list is shown.
        If Request.Params("FolderId") <> String.Empty Then
            Me.m_nFolderId = Request.Params("FolderId")
        End If

        ' A GET request that carries "Action" is ignored here and still loads.
        If Request.HttpMethod = "POST" And Request.Params("Action") <> String.Empty Then
            Me.m_nAction = Request.Params("Action")
        End If

        ' Example: Load with FolderId 0 lists folders, and Load with FolderId 7 lists the items of
        ' folder 7. Save stores the item, then lists its target folder.
        Select Case Me.m_nAction
            Case eAction.Load
                If m_nFolderId = 0 Then
                    LoadPortFolio()
                Else
                    LoadPortFolioContent()
                End If
            Case eAction.Save
                SavePortFolioContent()

        End Select
    End Sub

#End Region

#Region "Local Private Functions"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Load portfolio
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Sub LoadPortFolio()
        Dim MyPortCol As IPortfolioCollection = PortfolioFactory.GetCollection(Request.Params("sry"), m_MyUser)

        ' A user with no portfolio for the survey gets a default one with ApplyTo 1, saved and
        ' added to the collection. The filter below still shows it only when m_nApplyTo is 1 and
        ' its CreatedBy matches the user.
        If MyPortCol.Count = 0 Then
            Dim MyPort As IPortfolio = PortfolioFactory.GetPortfolio
            MyPort.Name = m_MyTranslation("optDefault")
            MyPort.SurveyId = Request.Params("sry")
            MyPort.ApplyTo = 1
            MyPort.Save()
            MyPortCol.Add(MyPort)
        End If

        Dim MyEnum As System.Collections.Generic.IEnumerator(Of IPortfolio) = MyPortCol.GetEnumerator()

        Dim sbBuffer As New Text.StringBuilder

        sbBuffer.Append("<root>")
        While MyEnum.MoveNext
            Dim MyPort As IPortfolio = MyEnum.Current
            ' Folders are passed to GetXmlNodeListAsString with 0 as the third argument, and items
            ' in LoadPortFolioContent with 1.
            If MyPort.ApplyTo = m_nApplyTo And MyPort.CreatedBy = m_MyUser.Id Then sbBuffer.Append(GetXmlNodeListAsString(MyPort.Id, MyPort.Name, 0, ""))
        End While

        sbBuffer.Append("</root>")

        m_strXmlFileName = AppContext.GetTempFile(".xml")

        Dim objStream As New IO.StreamWriter(m_strXmlFileName, False, Text.Encoding.UTF8)
        objStream.Write(sbBuffer.ToString)
        objStream.Close()

        m_strXmlFileName = "../.." & AppContext.GetPathAsUrl(m_strXmlFileName)

        ' The preamble must come before CreateContextualMenu, because the generated menu script
        ' refers to the MyContextMenu variable declared here.
        m_strContextualMenu = "Menu.prototype.cssFile =""../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"

        CreateContextualMenu()


    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Load portfolio content
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Sub LoadPortFolioContent()
        ' The folder's items are written as XML to a temporary UTF-8 file, and only its URL
        ' reaches the page.
        Dim Po As IPortfolio = PortfolioFactory.GetPortfolio(m_nFolderId)
        Dim sbBuffer As New Text.StringBuilder
        sbBuffer.Append("<root>")
        Dim MyEnum As System.Collections.Generic.IEnumerator(Of IPortfolioItem) = Po.Items.GetEnumerator()
        While MyEnum.MoveNext
            Dim MyItem As IPortfolioItem = MyEnum.Current
            sbBuffer.Append(GetXmlNodeListAsString(MyItem.Id, MyItem.Name, 1, ""))
        End While
        sbBuffer.Append("</root>")

        Dim sFileName As String = AppContext.GetTempFile(".xml")
        Dim sw As New IO.StreamWriter(sFileName, False, System.Text.Encoding.UTF8)
        sw.Write(sbBuffer.ToString)
        sw.Close()

        m_strXmlFileName = "../.." & AppContext.GetPathAsUrl(sFileName)
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Save portfolio content
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Sub SavePortFolioContent()
        ' An item with Id 0 is treated as new, so the allow check below tests only the target
        ' folder for it.
        Dim MyItem As IPortfolioItem = PortfolioFactory.GetPortfolioItem(Request.Params("ItemId"))
        ' This is computed before PortfolioId is overwritten at the next step. Moving an existing
        ' item therefore requires both its current folder and the target folder to be allowed.
        Dim isAllowed As Boolean = IsAllowedFolder(Me.m_nFolderId) And (MyItem.Id = 0 OrElse IsAllowedFolder(MyItem.PortfolioId))
        With MyItem
            .Name = Request.Params("ItemCaption")
            .SurveyId = Request.Params("sry")
            .PortfolioId = Me.m_nFolderId
            ' The item's definition is taken from the crosstab definition in the web cache, not
            ' from the request.
            .Definition = XTabFactory.GetDefinitionFromWebCache
            ' The "loadOpt" format is "key:value" pairs separated by ";". For example, "k1:0;k2:1"
            ' calls Update("k1","0") and then Update("k2","1").
            If Request.Params("loadOpt") <> String.Empty Then
                Dim arrLoadingOptions As String() = Request.Params("loadOpt").Split(";"c)
                Dim i As Integer = 0
                Dim arrLoadingOption As String()
                For i = 0 To arrLoadingOptions.Length - 1
                    arrLoadingOption = arrLoadingOptions(i).Split(":"c)
                    .LoadingOptions.Update(arrLoadingOption(0), arrLoadingOption(1))
                Next
            Else
                ' Without "loadOpt", the item's loading options are replaced by those derived from
                ' the user's settings for the current survey.
                Dim MySettings As ISurveySettings = SurveySettingsFactory.GetByUser(AppContext.GetSurvey.Id, AppContext.GetUser)
                .LoadingOptions = PortfolioFactory.GetPortfolioItemLoadingOptions(MySettings.LoadingOptions)
            End If
        End With
        ' AndAlso keeps Save from running when the folders are not allowed, and only a successful
        ' save is traced in the report.
        If isAllowed AndAlso MyItem.Save() Then
            m_nErrorId = 0
            m_strErrorDescription = String.Empty
            TraceInReport(csReportEvent.eEventType.SaveItemInPortFolio, MyItem.SurveyId, MyItem.Id, MyItem.PortfolioId, 0)
        Else
            ' A refused save has no exception of its own and keeps "Unknown error"; a failed Save
            ' shows the item's LastException message when there is one.
            m_nErrorId = -1
            m_strErrorDescription = "Unknown error"
            If Not IsNothing(MyItem.LastException) Then m_strErrorDescription = MyItem.LastException.Message
        End If

        ' The target folder is listed again whether or not the save succeeded, so the frame always
        ' shows fresh XML.
        LoadPortFolioContent()

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Whether the user may save in that folder, as SaveToPortFolioAsynch allows it
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend Shared Function IsAllowedFolder(ByVal nFolderId As Integer) As Boolean
        ' A folder id that yields no portfolio gives False. Otherwise the decision is left to
        ' SaveToPortFolioAsynch.IsAllowed, using the folder's ApplyTo and creator.
        Dim Port As IPortfolio = PortfolioFactory.GetPortfolio(nFolderId)
        Return Not IsNothing(Port) AndAlso SaveToPortFolioAsynch.IsAllowed(Port.ApplyTo, Port.CreatedBy)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Create the contextual menu
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Sub CreateContextualMenu()
        ' Builds the New, Rename and Delete items with a separator before Delete, each with an id,
        ' translated caption, icon and Action string. Its script is then appended to the preamble
        ' set in LoadPortFolio.
        Dim ConMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuMain", "mnuMain")
        ConMenu.MenuBarName = "MyContextMenu"


        ConMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuNew", m_MyTranslation("mnuNew")))
        ConMenu("mnuNew").IconSrc = "../../Styles/Images/Icon16x/New.png"
        ConMenu("mnuNew").Action = "createNewFolder"

        ConMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuRename", m_MyTranslation("mnuRename")))
        ConMenu("mnuRename").IconSrc = "../../Styles/Images/Icon16x/Rename.png"
        ConMenu("mnuRename").Action = "renameFolder"

        ConMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        ConMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDelete", m_MyTranslation("mnuRemove")))
        ConMenu("mnuDelete").IconSrc = "../../Styles/Images/Icon16x/Delete.png"
        ConMenu("mnuDelete").Action = "removeFolder"

        Me.m_strContextualMenu &= ConMenu.GetJSMenu(False)

    End Sub
#End Region

End Class
