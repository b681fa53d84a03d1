''' <summary>
''' Works on one of two .mdb database files, chosen by the db parameter: it backs the file up,
''' compacts and repairs it, or deletes backup files, and then lists the backups. Page_Load fixes
''' the database type and file name first, runs at most one posted action and calls LoadBackupFile
''' last, so the list shows that action's effect. Backups sit under
''' InstallRoot\ServerResources\DbBackup\, a folder that DoBackup and LoadBackupFile pass to
''' CreateFolder and that DeleteBackup builds paths from. Results reach the page through m_nErrorId,
''' m_strErrorDescription and m_strLatestBackup.
''' </summary>
Public Class DatabasesManagementIFrame
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_nAction As eAction = eAction.eNone
    Protected m_nDbType As eDbType
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    Protected m_strLatestBackup As String = String.Empty

    Private m_strDbName As String = String.Empty
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance()
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Enum eAction
        eNone = 0
        eDoBackup = 1
        eCompactAndRepair = 2
        eDeleteBackup = 3
    End Enum

    Enum eDbType
        eMainDb = 0
        eReportDb = 1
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The db value converts through its number, and a missing value gives 0, the main
        ' database. A number other than 0 or 1 leaves m_strDbName empty, while LoadBackupFile
        ' still lists report backups because its prefix test only checks for eMainDb.
        m_nDbType = CType(Request.Params("db"), eDbType)

        If Request.HttpMethod = "POST" And Request.Params("ActionId") <> "" Then
            m_nAction = CType(Request.Params("ActionId"), eAction)
        End If

        Select Case m_nDbType
            Case eDbType.eMainDb
                m_strDbName = "BrisaTec.mdb"
            Case eDbType.eReportDb
                m_strDbName = "BrisaTecReport.mdb"
        End Select

        Select Case m_nAction
            Case eAction.eDoBackup
                DoBackup()
            Case eAction.eCompactAndRepair
                CompactAndRepair()
            Case eAction.eDeleteBackup
                DeleteBackup()
            Case eAction.eNone
        End Select

        LoadBackupFile()
    End Sub

    Private Sub LoadBackupFile()
        Dim strBackupFolder As String
        Dim aFiles() As String
        Dim i As Integer
        Dim fInfo As System.IO.FileInfo
        Dim strPrefix As String
        Dim aBackups As New ArrayList
        Dim oBackup As Hashtable

        ' Stays "-" when no file matches; otherwise it ends as the creation time of the last
        ' matching file in name order, the newest backup (names end in yyyyMMddHHmmss).
        m_strLatestBackup = "-"
        strBackupFolder = AppSettings(SyvonixCommon.AppSettings.eKey.InstallRoot) & "ServerResources\DbBackup\"
        ' Directory.GetFiles throws when the folder does not exist, so CreateFolder is called
        ' before listing.
        CreateFolder(strBackupFolder)

        ' "BrisaTec_" is not a substring of "BrisaTecReport_", so each database lists only its own
        ' backups.
        strPrefix = CType(IIf(m_nDbType = eDbType.eMainDb, "BrisaTec_", "BrisaTecReport_"), String)

        aFiles = System.IO.Directory.GetFiles(strBackupFolder)
        Array.Sort(aFiles)

        For i = 0 To aFiles.Length - 1
            fInfo = New System.IO.FileInfo(aFiles(i))
            ' The prefix may appear anywhere in the file name, not only at its start.
            If fInfo.Name.IndexOf(strPrefix) <> -1 Then
                m_strLatestBackup = Format(fInfo.CreationTime, "dd/MM/yyyy HH:mm:ss")

                ' Each repeater row is a Hashtable with the keys FileName and CreationDate.
                oBackup = New Hashtable
                oBackup.Add("FileName", (fInfo.Name))
                oBackup.Add("CreationDate", m_strLatestBackup)
                aBackups.Add(oBackup)
            End If
        Next

        Me.MyRepeater.DataSource = aBackups
        Me.MyRepeater.DataBind()

    End Sub

    ''' <summary>
    ''' On success m_strErrorDescription carries the translated success message while m_nErrorId
    ''' stays 0, so a description alone does not mean an error.
    ''' </summary>
    Private Sub CompactAndRepair()

        If SyvonixDAL.DbFile.Compact(AppSettings(SyvonixCommon.AppSettings.eKey.DbFolder) & m_strDbName) Then
            m_strErrorDescription = m_MyTranslation("MsgCompact&RepairSuccess")
        Else
            m_nErrorId = -1
            m_strErrorDescription = SyvonixDAL.DbFile.LastException.Message
        End If
    End Sub


    ''' <summary>
    ''' DbFile.DoBackup returns an empty string on failure. Only that emptiness is tested, and the
    ''' message of DbFile.LastException then becomes the error text.
    ''' </summary>
    Private Sub DoBackup()
        Dim strFullDbName As String
        Dim strBackupFolder As String
        Dim strResult As String

        strFullDbName = AppSettings(SyvonixCommon.AppSettings.eKey.DbFolder) & m_strDbName
        strBackupFolder = AppSettings(SyvonixCommon.AppSettings.eKey.InstallRoot) & "ServerResources\DbBackup\"
        CreateFolder(strBackupFolder)

        strResult = SyvonixDAL.DbFile.DoBackup(strFullDbName, strBackupFolder)
        If strResult = String.Empty Then
            m_nErrorId = -1
            m_strErrorDescription = SyvonixDAL.DbFile.LastException.Message
        End If
    End Sub

    ''' <summary>
    ''' Deletes each accepted posted name from the backup folder under InstallRoot and then writes
    ''' one trace entry, whatever the number of files.
    ''' </summary>
    Private Sub DeleteBackup()
        Dim aFiles() As String
        Dim i As Integer
        Dim oSetting As SyvonixCommon.AppSettings

        oSetting = SyvonixCommon.AppSettings.GetInstance()
        If Request.Params("DeleteBackup") <> "" Then
            ' Names are separated by ";". For "BrisaTec_a.mdb;;..\b" only BrisaTec_a.mdb is
            ' deleted: empty entries and names holding "\", "/" or ":" are skipped.
            aFiles = Request.Params("DeleteBackup").Split(";"c)
            For i = 0 To aFiles.Length - 1
                If aFiles(i) <> "" AndAlso aFiles(i).IndexOfAny(New Char() {"\"c, "/"c, ":"c}) = -1 Then
                    DeleteFile(oSetting(SyvonixCommon.AppSettings.eKey.InstallRoot) & "ServerResources\DbBackup\" & aFiles(i), True)
                End If
            Next
            csLog.Trace(csLog.eType.Infos, "Delete the backup file", "", "BrisaTec.DatabasesManagementIFrame.aspx.vb.DeleteBackup()")
        End If

    End Sub

End Class
