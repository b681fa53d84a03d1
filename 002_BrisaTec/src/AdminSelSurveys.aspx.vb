Option Strict On
Option Explicit On 
Option Compare Binary

Imports SyvonixAnalysis
Imports SyvonixSurvey
Imports SyvonixExchange
Imports SyvonixCommon
Imports System.Web
Imports System.Text
Imports SyvonixDAL

''' <summary>
''' Admin page that runs at most one posted survey action, then rebuilds the survey list XML, the
''' server option script and the context menu script, and exposes the results through protected
''' fields.
''' </summary>
Public Class AdminSelSurveys
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Values arrive as the numeric "Action" request field; 3 and 4 have no member here, so a post
    ''' with either value matches no case in Page_Load.
    ''' </summary>
    Private Enum eAction
        AddSurvey = 1
        DeleteSurvey = 2
        ReloadAllSurvey = 5
        ReloadSurvey = 6
        ReloadSurveyData = 7
    End Enum

    Protected m_MyTranslation As Translation = AppContext.GetTranslation

    ''' <summary>
    ''' These numbers are compared against the Administration("Surveys") right level: 3 or more
    ''' unlocks the properties and import entries, and exactly 4 unlocks add and delete.
    ''' ReloadAndGeneration is not referenced in this class.
    ''' </summary>
    Private Enum eSurveyLevel
        FullControl = 4
        EditSurveys = 3
        ReloadAndGeneration = 2
    End Enum

    'Context menu string
    Protected m_strContextualMenu As String = String.Empty

    ''' <summary>
    ''' Only the action handlers set this. AddSurvey leaves it at 0 on success and reports through
    ''' m_nAddedSurveyId instead.
    ''' </summary>
    Protected m_nErrorId As Integer = 0 ' 0=no error, 1=success, -1=error
    Protected m_strErrorDescription As String = String.Empty

    ''' <summary>
    ''' Kept as the text "true" or "false" rather than a Boolean. It changes only when the menu is
    ''' built for a full control user, so other users always get "true".
    ''' </summary>
    Protected m_strIsLicenceAvailabled As String = "true"

    ''' <summary>
    ''' Holds the URL of the XML written by GenerateList, prefixed with "../../..".
    ''' </summary>
    Protected m_strXmlFileName As String = String.Empty

    'List all serveurs (file, via mail, ftp)
    Protected m_strServesList As String = String.Empty

    'Control error - Disabled button of creating 
    Protected m_nAddedSurveyId As Integer = 0

    'This local constant are used to give the possibility that procedure to return a value corresponding to an area of memory in AppContext
    Private AppSettings As AppSettings = appsettings.GetInstance()


    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The action is read only from a POST; any other method yields Nothing, which converts to
        ' 0 and matches no case. Actions run before GenerateList, so an added or deleted survey
        ' already shows in the list written for this response.
        Select Case CType(If(Request.HttpMethod = "POST", Me.Request.Params("Action"), Nothing), eAction)

            'Create new survey
            Case eAction.AddSurvey
                AddSurvey()

            'Delete an existing survey
            Case eAction.DeleteSurvey
                DeleteSurvey()

            'Reload all survey in memory 
            Case eAction.ReloadAllSurvey
                ReloadAllSurveys()

            'Reload a survey in memory 
            Case eAction.ReloadSurvey
                ReloadSurvey()

            ' Reloads only the survey's data, through ReloadData, and reports success with the
            ' same message as ReloadSurvey.
            Case eAction.ReloadSurveyData
                ReloadSurveyData()

        End Select

        'Generate the xml file for the list
        GenerateList()
        'Generate the list of servers
        GenerateServersList()
        ' This is an assignment, not an append, so the script starts fresh with the menu setup.
        ' GetContextualMenu appends the menu definition after it, so this must run first.
        m_strContextualMenu = "Menu.prototype.cssFile =""../../../Styles/css/MenuXp.css"";"
        m_strContextualMenu &= "Menu.prototype.mouseHoverDisabled = false;"
        m_strContextualMenu &= "var MyContextMenu = new MenuBar;"

        'Insertion du menu contextuel dans la page 
        GetContextualMenu()


    End Sub


    ''' <summary>
    ''' Writes every survey from SurveyFactory into a new temporary XML file and stores its URL for
    ''' the page; an empty collection still produces "&lt;ROOT&gt;&lt;/ROOT&gt;".
    ''' </summary>
    Private Sub GenerateList()

        'Get collection of survey
        Dim recItems As IEnumerator(Of ISurvey) = SurveyFactory.GetCollection().GetEnumerator
        'Create objet
        Dim oSurvey As ISurvey = Nothing
        'Create xml file in temporary folder
        Dim strPath As String = AppContext.GetTempFile(".xml")

        ' The whole document is built in memory and written in one go.
        Dim oStrBuilder As New StringBuilder

        oStrBuilder.Append("<ROOT>")

        While recItems.MoveNext
            oSurvey = recItems.Current

            ' Each node carries the survey id, the HTML-encoded name, the constant "1" and an
            ' extra attribute d holding the encoded description.
            oStrBuilder.Append(mdUsefull.GetXmlNodeListAsString(CStr(oSurvey.Id), mdUsefull.HtmlEncode(oSurvey.Name), "1", _
            "d=""" & mdUsefull.HtmlEncode(oSurvey.Description) & """"))

            ' Cleared so that no reference is carried into the next pass of the loop.
            oSurvey = Nothing

        End While

        oStrBuilder.Append("</ROOT>")

        ' The False argument overwrites rather than appends, and the file is written as UTF-8.
        Dim oWriter As New System.IO.StreamWriter(strPath, False, System.Text.Encoding.UTF8)

        oWriter.Write(oStrBuilder.ToString())
        oWriter.Close()

        m_strXmlFileName = "../../.." & AppContext.GetPathAsUrl(strPath)
    End Sub


    'Get the list of servers to fill the servers combobox
    Private Sub GenerateServersList()

        ' Reset first because the field is built by appending.
        m_strServesList = String.Empty
        Dim itServer As IEnumerator(Of IServer) = ServerFactory.GetRootServerCollection.GetEnumerator

        While itServer.MoveNext


            ' Servers whose loading mode is graphic file or FTP are left out of the combobox.
            If itServer.Current.BrisaTecServer.LoadingMode <> eComponentLoadingMode.eGraphicFile AndAlso _
               itServer.Current.BrisaTecServer.LoadingMode <> eComponentLoadingMode.eFtp Then

                'Get the name of array element
                Dim strElementName As String = itServer.Current.Name.Replace("""", "\""")

                ' The label adds the survey count and the translated word. For example, a server
                ' named Main with 3 surveys gives Main (3 <lblSurveys text>), with double quotes
                ' in the name escaped so the JavaScript string stays valid.
                strElementName &= " (" & itServer.Current.GetSurveysCount()
                strElementName &= " " & m_MyTranslation("lblSurveys") & ")"

                ' Each entry appends a JavaScript Option to the end of m_arrServers, with the
                ' server Id as the option value.
                m_strServesList &= String.Format("m_arrServers[m_arrServers.length]=new Option(""{0}"",{1});", strElementName, itServer.Current.Id)

            End If

        End While


    End Sub


    'Get full path of the new created survey and open that survey without loading
    Private Sub AddSurvey()

        ' A user other than id 1 who has their own survey directory uses that directory as the
        ' base. Everyone else uses the configured SurveyDirectory.
        Dim current As SyvonixUsers.User = appcontext.GetUser
        Dim sSurveyDirectory As String = AppSettings(AppSettings.eKey.SurveyDirectory)

        ' This uses And, not AndAlso, so both comparisons are always evaluated.
        If Not current.id = 1 And Not current.SurveyDirectory = String.Empty Then
            sSurveyDirectory = current.SurveyDirectory
        End If
        'Construct the full path of the survey
        Dim strPath As String = sSurveyDirectory & Me.Request.Params("sPath")

        'The survey file must stay inside the survey directory
        If Not IsInsideFolder(sSurveyDirectory, strPath) Then
            ' A path that leaves the base folder is rejected with a generic error, and no survey
            ' is created.
            m_nErrorId = -1
            m_strErrorDescription = New csError(csError.eCustomError.eUNKNOWN).MessageForJS
            Exit Sub
        End If

        'Get the file name 
        Dim strSurveyName As String = mdUsefull.GetFileName(strPath)

        ' These calls strip known extensions wherever they appear in the name, not only at the
        ' end. For example, Study.qem becomes Study.
        strSurveyName = strSurveyName.Replace(".qes", String.Empty)
        strSurveyName = strSurveyName.Replace(".qem", String.Empty)
        strSurveyName = strSurveyName.Replace(".pkd", String.Empty)
        strSurveyName = strSurveyName.Replace(".qew", String.Empty)
        strSurveyName = strSurveyName.Replace(".sav", String.Empty)

        ' Any dots are removed and exactly one is put back in front, so the Select below sees
        ' ".qem" whether or not the helper returns the dot.
        Dim strExtension As String = "." & mdUsefull.GetFileExtension(strPath).Replace(".", String.Empty)
        Dim dataSourceType As SyvonixSurvey.eDataSourceType = eDataSourceType.eQes

        ' An unknown extension falls through and keeps the eQes default set above.
        Select Case strExtension
            Case ".qes"
                dataSourceType = eDataSourceType.eQes

            Case ".qew"
                dataSourceType = eDataSourceType.eQew

            Case ".qem"
                dataSourceType = eDataSourceType.eQem

            ' .sav files are registered with the same data source type as .pkd.
            Case ".pkd", ".sav"
                dataSourceType = eDataSourceType.ePkd

        End Select
        Dim oSurvey As ISurvey = Nothing

        ' A new, unsaved survey is created. It gets its Id only once Save succeeds, which is why
        ' m_nAddedSurveyId is read afterwards.
        oSurvey = SurveyFactory.GetSurvey
        oSurvey.Name = strSurveyName
        oSurvey.AddDataSource(strPath, dataSourceType)
        ' ServerId comes from the posted combobox value built by GenerateServersList.
        oSurvey.ServerId = Converter.ToInt(Request.Params("ServerId"))

        If oSurvey.Save Then

            Me.m_nAddedSurveyId = oSurvey.Id
            mdUsefull.TraceInReport(csReportEvent.eEventType.AddSurvey, oSurvey.Id)

        Else
            ' LastException may be empty after a failed save, so a plain fallback message is used.
            If Not IsNothing(oSurvey.LastException) Then
                m_strErrorDescription = oSurvey.LastException.Message
            Else
                m_strErrorDescription = "Unknown error"
            End If
            m_nErrorId = -1
        End If


    End Sub


    'Delete survey 
    Private Sub DeleteSurvey()

        ' The posted SurveyId selects the survey to delete; the log entry below describes deletion
        ' as sending it to the recycle bin.
        Dim nSurveyId As Integer = CInt(Me.Request.Params("SurveyId"))

        Dim oSurvey As ISurvey = SurveyFactory.GetSurvey(nSurveyId)

        If oSurvey.Delete Then

            mdUsefull.TraceInReport(csReportEvent.eEventType.DeleteSurvey, nSurveyId)
            csLog.Trace(csLog.eType.Infos, "Send survey in the recycle bin", "Send the survey '" & oSurvey.Name & "' in Recycle bin", "BrisaTec.ISurvey.Delete()")

        Else
            If Not IsNothing(oSurvey.LastException) Then
                m_strErrorDescription = oSurvey.LastException.Message
            Else
                m_strErrorDescription = "Unknown error"
            End If
            m_nErrorId = -1

        End If

    End Sub


    'Reload survey
    Private Sub ReloadSurvey()

        Dim nSurveyId As Integer = CInt(Me.Request.Params("SurveyId"))
        Dim oSurvey As ISurvey = SurveyFactory.GetSurvey(nSurveyId)

        ' On success m_nErrorId becomes 1 and a translated message is shown. On failure it becomes
        ' -1 with the exception text, or the fallback message.
        If oSurvey.Reload Then

            m_nErrorId = 1

            m_strErrorDescription = m_MyTranslation("MsgReloadSuccessullyDone")
            mdUsefull.TraceInReport(csReportEvent.eEventType.ReloadSurvey, nSurveyId)

        Else
            m_nErrorId = -1

            If Not IsNothing(oSurvey.LastException) Then
                m_strErrorDescription = oSurvey.LastException.Message
            Else
                m_strErrorDescription = "Unknown error"
            End If


        End If

    End Sub

    'Reload survey data
    Private Sub ReloadSurveyData()

        Dim nSurveyId As Integer = CInt(Me.Request.Params("SurveyId"))
        Dim oSurvey As ISurvey = SurveyFactory.GetSurvey(nSurveyId)


        If oSurvey.ReloadData Then

            m_nErrorId = 1
            m_strErrorDescription = m_MyTranslation("MsgReloadSuccessullyDone")

            mdUsefull.TraceInReport(csReportEvent.eEventType.ReloadSurvey, nSurveyId)

        Else
            m_nErrorId = -1
            If Not IsNothing(oSurvey.LastException) Then
                m_strErrorDescription = oSurvey.LastException.Message
            Else
                m_strErrorDescription = "Unknown error"
            End If

        End If

    End Sub

    'Reload all survey
    Private Sub ReloadAllSurveys()

        ' Reports a single pass or fail for the whole reload; a failure gives the generic unknown
        ' error, not a per-survey message.
        If SurveyFactory.ReloadAllSurveys Then
            m_nErrorId = 1
            m_strErrorDescription = m_MyTranslation("MsgReloadSuccessullyDone")
            mdUsefull.TraceInReport(csReportEvent.eEventType.ReloadAllSurvey)
        Else
            m_nErrorId = -1
            Dim oError As New csError(csError.eCustomError.eUNKNOWN)
            m_strErrorDescription = oError.MessageForJS
        End If

    End Sub

    ''' <summary>
    ''' Builds the context menu from the user's Surveys administration level and appends its script
    ''' to m_strContextualMenu. The refresh, reload and structure generation entries are added at
    ''' every level.
    ''' </summary>
    Private Sub GetContextualMenu()

        Dim myMenu As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuRoot", "mnuRoot")
        myMenu.MenuBarName = "MyContextMenu"

        ' Read once and used for every permission check below.
        Dim nAdminSurveysLevel As SyvonixUsers.Right.eLevel = SyvonixCommon.AppContext.GetRight().Administration("Surveys").Level

        If nAdminSurveysLevel >= eSurveyLevel.EditSurveys Then

            'Add a menu given the structure message 
            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDisplay", m_MyTranslation("mnuDisplay")))
            myMenu("mnuDisplay").Action = "ShowSurveyProperties"

        End If

        '----> menus below are reserved for full control users
        If nAdminSurveysLevel = eSurveyLevel.FullControl Then

            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuAddSurvey", m_MyTranslation("mnuAddSurvey")))
            myMenu("mnuAddSurvey").IconSrc = "../../../Styles/Images/Icon16x/QesFile.png"
            myMenu("mnuAddSurvey").Action = "AddSurvey"

            ' Adding is disabled once the survey count reaches the license limit. For example,
            ' MaxSurveys 10 with 10 surveys disables the entry and sets the flag to "false".
            If LicenseFactory.GetLicense.MaxSurveys <= SurveyFactory.GetSurveyCount Then
                m_strIsLicenceAvailabled = "false"
                myMenu("mnuAddSurvey").isDisabled = True
            Else
                m_strIsLicenceAvailabled = "true"
            End If

            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        End If

        'Regenerate the survey XML file
        myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuRefreshSurveyList", m_MyTranslation("mnuRegenerateSurveysXMLList")))
        myMenu("mnuRefreshSurveyList").Action = "RefreshSurveyList"
        myMenu("mnuRefreshSurveyList").IconSrc = "../../../Styles/Images/Icon16x/Refresh.png"

        myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        ' The three reload actions are grouped into a submenu attached to mnuRoot.
        Dim mnuReload As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuReload", m_MyTranslation("mnuReload"))

        'Reload a survey
        mnuReload.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuReloadSurvey", m_MyTranslation("mnuReloadSurvey")))
        mnuReload("mnuReloadSurvey").Action = "ReloadSurvey"

        'Reload the survey data
        mnuReload.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuReloadSurveyData", "Reload survey data"))
        mnuReload("mnuReloadSurveyData").Action = "ReloadSurveyData"

        'Reload all survey
        mnuReload.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuReloadAllSurveys", m_MyTranslation("mnuReloadAllSurveys")))
        mnuReload("mnuReloadAllSurveys").Action = "ReloadAllSurveys"

        mnuReload.MenuBarName = "mnuRoot"
        mnuReload.isContentSubMenu = True
        myMenu.Add(mnuReload)

        myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        If nAdminSurveysLevel >= eSurveyLevel.EditSurveys Then
            Dim mnuImport As New csJSMenu(csJSMenu.eItemMenu.Menu, "mnuImport", m_MyTranslation("mnuImport"))
            mnuImport.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuImportSubPop", m_MyTranslation("mnuImportSubPop")))
            mnuImport("mnuImportSubPop").Action = "ImportSubPop"

            mnuImport.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuImportPortfolio", m_MyTranslation("mnuImportPortfolio")))
            mnuImport("mnuImportPortfolio").Action = "ImportPortfolio"

            mnuImport.MenuBarName = "mnuRoot"
            mnuImport.isContentSubMenu = True

            myMenu.Add(mnuImport)
            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

        End If

        myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuGenerateSurveyStructure", m_MyTranslation("mnuGenerateSurveyStructure")))
        myMenu("mnuGenerateSurveyStructure").Action = "GenerateXmlOfSurvey"

        If nAdminSurveysLevel = eSurveyLevel.FullControl Then

            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Separator, "", ""))

            'Delete the survey
            myMenu.Add(New csJSMenu(csJSMenu.eItemMenu.Item, "mnuDelete", m_MyTranslation("mnuRemove")))
            myMenu("mnuDelete").IconSrc = "../../../Styles/Images/Icon16x/Delete.png"
            myMenu("mnuDelete").Action = "DeleteSurvey"

        End If

        ' Appended after the setup text that Page_Load already put in place.
        m_strContextualMenu &= myMenu.GetJSMenu
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

#End Region


End Class
