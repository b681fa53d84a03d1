Imports System.Xml

Namespace SyvonixCommon

    ''' <summary>
    ''' The settings shared by the web site, AVTasksManager and AVCleaner, read from one XML file
    ''' (&lt;settings&gt;&lt;add key="..." value="..."/&gt;&lt;/settings&gt;). "{root}" in a value stands for the
    ''' folder that holds the file.
    ''' </summary>
    Public Class AppSettings

        ''' <summary>
        ''' FindSettingsFile searches for this name in the program's folder and then in each parent.
        ''' </summary>
        Public Const SettingsFileName As String = "BrisaTec.settings.xml"
        ''' <summary>
        ''' An environment variable whose value, when set, names the settings file outright.
        ''' </summary>
        Public Const SettingsVariable As String = "BRISATEC_SETTINGS"

        ''' <summary>
        ''' Each member's name, through ToString, is the key looked up in the file, so renaming a
        ''' member changes which setting it reads.
        ''' </summary>
        Public Enum eKey
            ActivityTimeOut
            AllowBinaryVersionChecking
            AllowSyvonixTechSupport
            APP_PATH
            AppLogsDirectory
            AppRelease
            AppTasksDirectory
            AppToolBarTitle
            ASAP_UseDatabase
            AutoStartAVS
            AutoStartAVTasks
            AV_RelativeBrowserPath
            AV_RelativeWebSitePath
            AV_RootPath
            BackupDirectory
            BASES_PATH
            BasePath
            BIN_PATH
            CacheDelay
            CHART_ENGINE
            ChartEngine
            ClientDirectory
            ConnectionString
            ConnexionTimeOut
            csReportQueryString
            CurrentVersionDate
            DbFolder
            DS_DATA_PATH
            eDownloadCenterKey
            eFAQUrl
            email_version
            eServerRootPath
            eUserComment
            eUserGuideUrl
            GENERAL_UrlOfCompany
            InstallDir
            InstallRoot
            IsUseBrisaTecReader
            LatestVersionDate
            LAUTH_AccountManagement
            LAUTH_ActiveDirectory
            LAUTH_FirstTimeLoginValidity
            LicenceAlertDelay
            LockDuration
            LogDirectory
            LogTimeToLive
            MaxSessionTimeOut
            NumberOfAttempts
            PhysicalAppPath
            ProductVersion
            QuestionnairesFolder
            ReportDb
            SaveChart_EnableFLASH
            Sender_Address
            Sender_DisplayName
            ServerPath
            SmtpEnableSsl
            SmtpPassword
            SmtpPort
            SmtpServer
            SmtpUserName
            surveyHaveCategory
            SurveyDirectory
            SYVONIX_APP_PATH
            SyvonixBasePath
            SyvonixCtrlPath
            SyvonixQesPath
            TracesDir
            UploadDirectory
            URLForComment
            URLForDownloadCenter
            URLForFAQ
            URLForHelp
            URLOfApplication
            URLOfWebSite
            VistaPath
            VistaURLPath
        End Enum

        ''' <summary>
        ''' These names share the same dictionary as eKey, so a name present in both enums reads one
        ''' value.
        ''' </summary>
        Public Enum eAJAXKey
            DisallowConcurrentUsers
            HelpURL
            SessionTimeOut
        End Enum

        Private Shared _instance As AppSettings
        ''' <summary>
        ''' Keys compare without case, so key="connectionstring" in the file answers
        ''' eKey.ConnectionString.
        ''' </summary>
        Private ReadOnly _values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Nothing when Reload found no file; Save then writes nothing.
        ''' </summary>
        Private _filePath As String

        Public Shared Function GetInstance() As AppSettings
            ' The first call creates and loads the instance; later calls return the same one,
            ' whose values change only through Reload or the setters.
            If _instance Is Nothing Then
                _instance = New AppSettings()
                _instance.Reload()
            End If
            Return _instance
        End Function

        ''' <summary>The value of a key, "" when the file does not name it.</summary>
        Default Public Property Item(ByVal key As eKey) As String
            Get
                Return GetValue(key.ToString())
            End Get
            Set(ByVal value As String)
                SetValue(key.ToString(), value)
            End Set
        End Property

        Default Public Property Item(ByVal key As eAJAXKey) As String
            Get
                Return GetValue(key.ToString())
            End Get
            Set(ByVal value As String)
                SetValue(key.ToString(), value)
            End Set
        End Property

        ''' <summary>Writes the values back into the settings file; "{root}" stays in the paths.</summary>
        Public Sub Save()
            If _filePath Is Nothing Then Return
            ' This is the same folder that Reload put in place of {root}, computed again from the
            ' file's full path.
            Dim root As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(_filePath))
            Dim doc As New XmlDocument()
            ' The file is loaded again, so its elements other than the add values stay as they
            ' are.
            doc.Load(_filePath)
            For Each pair As KeyValuePair(Of String, String) In _values
                Dim node As XmlElement = CType(doc.SelectSingleNode("/settings/add[@key='" & pair.Key & "']"), XmlElement)
                ' A key without an add element gets a new one appended to the root element.
                If node Is Nothing Then
                    node = doc.CreateElement("add")
                    node.SetAttribute("key", pair.Key)
                    doc.DocumentElement.AppendChild(node)
                End If
                ' With the file in C:\BT, the value C:\BT\Logs is written as {root}\Logs. The
                ' replacement is case-sensitive, so a path typed in another case stays literal.
                node.SetAttribute("value", pair.Value.Replace(root, "{root}"))
            Next
            doc.Save(_filePath)
        End Sub

        ''' <summary>A value that no eKey names (e.g. the port of a remote service), "" when absent.</summary>
        Public Function GetValue(ByVal name As String) As String
            Dim value As String = Nothing
            ' Both indexers come here, and a missing key gives "" rather than Nothing.
            If _values.TryGetValue(name, value) Then Return value
            Return ""
        End Function

        ''' <summary>Sets a value that no eKey names (e.g. the port of a remote service); Save stores it.</summary>
        Public Sub SetValue(ByVal name As String, ByVal value As String)
            ' Only the copy in memory changes; a Reload before Save discards it.
            _values(name) = value
        End Sub

        ''' <summary>The path of the settings file, "" when there is none.</summary>
        Public Shared Function GetSyvonixConfigPath() As String
            Dim path As String = FindSettingsFile()
            ' The file named by BRISATEC_SETTINGS may not exist, so existence is checked here too.
            If path Is Nothing OrElse Not File.Exists(path) Then Return ""
            Return path
        End Function

        ''' <summary>The settings file: the file named by BRISATEC_SETTINGS, else the nearest
        ''' BrisaTec.settings.xml in the program's folder or one of its parents.</summary>
        Public Shared Function FindSettingsFile() As String
            Dim named As String = Environment.GetEnvironmentVariable(SettingsVariable)
            ' The variable wins even when its file is missing; no folder search follows.
            If Not String.IsNullOrEmpty(named) Then Return named
            Dim folder As DirectoryInfo = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            While folder IsNot Nothing
                Dim candidate As String = System.IO.Path.Combine(folder.FullName, SettingsFileName)
                If File.Exists(candidate) Then Return candidate
                ' Parent is Nothing above the drive root, which ends the search.
                folder = folder.Parent
            End While
            Return Nothing
        End Function

        ''' <summary>Reads the settings file again.</summary>
        Public Sub Reload()
            ' Clearing first means that, with no file, every key reads as "" instead of its old
            ' value.
            _values.Clear()
            _filePath = FindSettingsFile()
            If _filePath Is Nothing OrElse Not File.Exists(_filePath) Then Return
            Dim root As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(_filePath))
            Dim doc As New XmlDocument()
            doc.Load(_filePath)
            For Each node As XmlElement In doc.SelectNodes("/settings/add")
                ' With the file in C:\BT, {root}\Logs reads as C:\BT\Logs; a key repeated in the
                ' file keeps its last value.
                _values(node.GetAttribute("key")) = node.GetAttribute("value").Replace("{root}", root)
            Next
        End Sub

    End Class

End Namespace
