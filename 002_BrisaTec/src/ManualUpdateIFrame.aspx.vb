Imports System.IO
Imports SyvonixCommon

''' <summary>
''' Runs a manual update wizard shown in an iframe, with one step per POST chosen by the Action
''' field. The selected components arrive in arrComponent as a semicolon-separated list of
''' eComponentType numbers. Upload walks that list one request at a time using nFileIndex: it saves
''' the zip posted for the previous entry under ServerResources, then asks for the next one. After
''' the last entry it moves to the options step. DoUpdate maps the same list and the option
''' checkboxes into a single update element written to ManualUpdate.xml, and makes sure
''' UpdateState.xml exists. The markup reads the protected fields for panels, title, error and
''' progress.
''' </summary>
Public Class ManualUpdateIFrame
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation()

    Protected m_strActionTitle As String = ""
    ''' <summary>
    ''' One display style per panel, indexed by the eAction value of the component selection, upload
    ''' and options steps (0 to 2).
    ''' </summary>
    Protected m_arrVisible(2) As String

    Protected m_nAction As eAction = eAction.eComponentSelection
    ''' <summary>
    ''' Set to -1 when saving an uploaded file fails; m_strErrorDescription then holds a message
    ''' formatted for JavaScript.
    ''' </summary>
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = ""

    ''' <summary>
    ''' Position in the component list, written back to the page so the next POST sends it as
    ''' nFileIndex.
    ''' </summary>
    Protected m_nIndex As Integer = 0
    Protected m_strSelComponent As String = ""
    Protected m_strCurrentComponentName As String = ""
    Protected m_isRestarWebSite As Boolean = False
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()


    Public Enum eAction
        eComponentSelection
        eUploadFile
        eSelectOptions
        eDoUpdate
    End Enum

    ''' <summary>
    ''' The order must match the file-name and install-directory arrays in Upload and DoUpdate,
    ''' which are indexed by these values.
    ''' </summary>
    Public Enum eComponentType
        eWebSite
        eDatabases
        eControls
        eUpdater
    End Enum


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Every panel is hidden first; the chosen step then shows exactly one.
        Me.m_arrVisible(0) = "none"
        Me.m_arrVisible(1) = "none"
        Me.m_arrVisible(2) = "none"

        ' A GET, or a POST without an Action value, keeps the component selection step.
        If Request.HttpMethod = "POST" And Request.Params("Action") <> "" Then
            m_nAction = CType(Request.Params("Action"), eAction)
        End If

        m_strSelComponent = Request.Params("arrComponent")

        Select Case m_nAction
            Case eAction.eComponentSelection
                m_arrVisible(0) = "block"
                m_strActionTitle = m_MyTranslation("lblTitleCompsSelection")

            Case eAction.eUploadFile
                Upload()

            Case eAction.eSelectOptions

            Case eAction.eDoUpdate
                DoUpdate()
        End Select
    End Sub

    Private Sub Upload()
        ' Component zip names and label keys, each indexed by the eComponentType number.
        Dim arrComponentName() As String = Split("BrisaTec.zip,SyvonixBase.zip,BrisaTecCtrl.zip,BrisaTecUpdater.zip", ",")
        Dim arrLabel() As String = Split("chkBrisaTecWebSite,chkDatabases,chkControls,chkUpdaterControl", ",")

        m_nIndex = CInt(Request.Params("nFileIndex"))

        'upload check
        Dim ArrIndex() As String = m_strSelComponent.Split(CChar(";"))
        ' Index 0 is the first request of the step, before any file has been asked for, so nothing
        ' is saved then.
        If Not (MyHttpFile Is Nothing) And m_nIndex > 0 Then
            Dim MyPostedFile As System.Web.HttpPostedFile = MyHttpFile.PostedFile
            Dim nfileSize As Integer = MyPostedFile.ContentLength
            Dim FileContent(nfileSize - 1) As Byte
            ' Only saves when the file input actually held a file name.
            If MyHttpFile.Value <> "" Then
                Dim MyAppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance
                MyPostedFile.InputStream.Read(FileContent, 0, nfileSize)
                ' Uses m_nIndex - 1 because the file being received belongs to the component
                ' requested by the previous response.
                Dim MyError As csError = mdUsefull.SaveUploadedFile(MyAppSettings(SyvonixCommon.AppSettings.eKey.eServerRootPath) & "ServerResources\" & arrComponentName(CInt(ArrIndex(m_nIndex - 1))), FileContent)
                ' On failure the wizard still advances; the error is only reported through the two
                ' error fields.
                If MyError.ErrorType <> csError.eCustomError.e_No_Error Then
                    m_nErrorId = -1
                    m_strErrorDescription = MyError.MessageForJS
                End If
            End If
        End If

        If m_nIndex = ArrIndex.Length - 1 Then
            m_nAction = eAction.eSelectOptions
            ShowDoUpdate()
        Else
            m_strActionTitle = m_MyTranslation("lblTitleCompsUpload") & " « " & Me.m_MyTranslation(arrLabel(CInt(ArrIndex(m_nIndex)))) & " »"

            Me.m_strCurrentComponentName = arrComponentName(CInt(ArrIndex(m_nIndex)))

            ' m_nAction is eUploadFile here, so this shows the upload panel.
            m_arrVisible(m_nAction) = "block"
            ' Incremented after choosing the component, so the next POST carries the index one
            ' past the file it uploads.
            m_nIndex += 1
        End If
    End Sub

    Private Sub ShowDoUpdate()
        ' Upload sets m_nAction to eSelectOptions before calling this, so the options panel
        ' becomes visible.
        m_arrVisible(m_nAction) = "block"
        m_strActionTitle = m_MyTranslation("lblTitleUpdate")
    End Sub


    Private Sub DoUpdate()
        Dim arrComponentName() As String = Split("BrisaTec.zip,SyvonixBase.zip,BrisaTecCtrl.zip,BrisaTecUpdater.zip", ",")
        ' Install-directory keys per component; controls and updater share the same key.
        Dim arrInstallDir() As String = Split("BrisaTecPath,SyvonixBasePath,SyvonixCtrlPath,SyvonixCtrlPath", ",")
        Dim arrIndex() As String
        Dim nLoop As Integer

        Dim strFileName As String = ""
        Dim strInstallDir As String = ""
        Dim eComponent As eComponentType
        Dim strXml As String
        Dim nUpdateUpdater As Integer = 0
        Dim nUpdateDb As Integer = 0
        Dim nUpdateAVM As Integer = 0
        Dim nDllRegistry As Integer = 0

        Dim strXmlURL As String = ""

        'delete all files in ServerResources
        mdUsefull.cleanServerResources()

        Dim myAppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance

        ' The value does not matter: any non-empty value turns the flag on, as posted checkboxes
        ' only send a value when checked.
        If Request.Params("isUpdateDb") <> "" Then nUpdateDb = 1
        If Request.Params("isUpdateAVM") <> "" Then nUpdateAVM = 1
        If Request.Params("isRegistry") <> "" Then nDllRegistry = 1

        ' Exposed to the page as a field rather than being written into the XML.
        If Request.Params("isRestartWebSite") <> "" Then m_isRestarWebSite = True

        arrIndex = m_strSelComponent.Split(CChar(";"))
        If m_strSelComponent <> "" Then
            For nLoop = 0 To arrIndex.Length - 1
                ' Skips the empty entry left by the trailing separator.
                If arrIndex(nLoop) <> "" Then
                    eComponent = CType(arrIndex(nLoop), eComponentType)
                    If strFileName <> "" Then strFileName &= ";"
                    If strInstallDir <> "" Then strInstallDir &= ";"
                    ' Names and directories are joined with ";" in the same order, so the nth
                    ' entries of both attributes belong together.
                    strFileName &= arrComponentName(eComponent)
                    strInstallDir &= arrInstallDir(eComponent)

                    If eComponent = eComponentType.eUpdater Then nUpdateUpdater = 1
                End If
            Next nLoop
        End If

        ' Example with "0;2;" and only the database box checked:
        ' filename="BrisaTec.zip;BrisaTecCtrl.zip", installdir="BrisaTecPath;SyvonixCtrlPath",
        ' isUpdateAVUpdater="0", isUpdateDb="1", and the other flags "0".
        strXml = "<root>" _
        & "<update filename=""" & strFileName & """ installdir=""" & strInstallDir _
        & """ isUpdateAVUpdater=""" & nUpdateUpdater _
        & """ isUpdateDb=""" & nUpdateDb _
        & """ isUpdateAVM=""" & nUpdateAVM _
        & """ isDllRegistry=""" & nDllRegistry _
        & """/></root>"

        strXmlURL = myAppSettings(AppSettings.eKey.eServerRootPath) & "ServerResources\ManualUpdate.xml"

        ' False overwrites any previous instruction file; the content is written as UTF-8.
        Dim oWriter As StreamWriter = New StreamWriter(strXmlURL, False, System.Text.Encoding.UTF8)
        oWriter.Write(strXml)
        oWriter.Close()

        'delete all files in ServerResources
        mdUsefull.cleanServerResources()

        strXmlURL = myAppSettings(AppSettings.eKey.eServerRootPath) & "ServerResources\UpdateState.xml"
        ' Only creates the state file with the stopped state when it is missing, so an existing
        ' state is left unchanged.
        If mdUsefull.isFileExists(strXmlURL) = False Then
            mdUsefull.WriteUpdateState(mdUsefull.eAVSState.eStopped)
        End If

        Me.m_strActionTitle = Me.m_MyTranslation("lblUpdateRunning")
    End Sub

End Class
