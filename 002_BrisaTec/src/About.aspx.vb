Imports SyvonixUsers
Imports SyvonixCommon
Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Web.UI.WebControls

''' <summary>
''' The About page builds its display strings from translations and application settings, then binds
''' the version details of a fixed list of program files to the rptVersion repeater.
''' </summary>
Public Class About
    Inherits System.Web.UI.Page

    Protected m_MyTranslation As Translation = AppContext.GetTranslation
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance
    Protected m_strNameOfProduct As String = String.Empty
    Protected m_strVersionOfProduct As String = String.Empty
    Protected m_strLatestUpdate As String = String.Empty
    Protected m_strAVSVersion As String = String.Empty
    Protected m_strAVSCtrlVersion As String = String.Empty
    Protected m_strSyvonixAPIVersion As String = String.Empty
    Protected m_strAllRightReserved As String = String.Empty
    Protected m_strAbout As String = String.Empty
    Protected m_strDBDriver As String = String.Empty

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

    ''' <summary>
    ''' A value type holding the name, file version and last write time of one file, or a not-found
    ''' flag when the path does not exist. Page_Load fills a list of these for rptVersion.
    ''' </summary>
    Public Structure FileInformation

        Private m_strName As String
        Private m_strVersion As String
        Private m_Date As Date
        Private m_isNotFound As Boolean

        Public Sub New(ByVal FilePath As String)
            ' A missing file sets only m_isNotFound. The name stays Nothing and the version and
            ' date keep their default values.
            If File.Exists(FilePath) = False Then
                m_isNotFound = True
            Else
                Dim cFileInfo As New FileInfo(FilePath)
                m_strName = cFileInfo.Name
                m_strVersion = FileVersionInfo.GetVersionInfo(FilePath).FileVersion.Replace(",", ".").Replace(" ", "")
                m_Date = cFileInfo.LastWriteTime
            End If
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_strName
            End Get
        End Property

        ''' <summary>
        ''' Returns " ~ Unknown ~ " for a missing file. Otherwise it returns "- version - date",
        ''' with the date as day/month/year and 24-hour time down to seconds.
        ''' </summary>
        Public Function GetVersionInfo() As String
            If m_isNotFound Then
                GetVersionInfo = " ~ Unknown ~ "
            Else
                Dim strDateOfFile = Format(m_Date, "dd/MM/yyyy HH:mm:ss")

                GetVersionInfo = String.Format("- {0} - {1}", m_strVersion, strDateOfFile)
            End If
        End Function

    End Structure

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The translated text is used as a format string, and its {0} receives the current year.
        m_strAllRightReserved = String.Format(m_MyTranslation("AllRightsReservedLink"), DateTime.Now.Year)
        Dim oAVSSetting As AppSettings = AppSettings.GetInstance
        m_strAbout = m_MyTranslation("frmAbout") & " BrisaTec"
        m_strNameOfProduct = m_MyTranslation("lblProductName") & " - syvonix<b>vista</b>"
        ' Version and dates come from application settings. TransformDateToString formats the
        ' stored dates with the same pattern that GetVersionInfo uses.
        m_strVersionOfProduct = m_MyTranslation("lblProductVersion") & " - " & _
                                oAVSSetting(AppSettings.eKey.ProductVersion) & _
                                " - " & TransformDateToString(oAVSSetting(AppSettings.eKey.CurrentVersionDate), "dd/MM/yyyy HH:mm:ss")
        m_strLatestUpdate = m_MyTranslation("lblProductLatestUpdate") & " - " & TransformDateToString(oAVSSetting(AppSettings.eKey.LatestVersionDate), "dd/MM/yyyy HH:mm:ss")

        m_strDBDriver = m_MyTranslation("lblDBDriver") & " - "
        ' Only the Access and SQL Server providers add a driver name. Any other provider leaves
        ' just the label and the dash.
        Select Case SyvonixDAL.QueryFactory.GetQuery.Provider
            Case SyvonixDAL.Query.eProvider.AccessProvider
                m_strDBDriver &= "Microsoft Access Driver (.mdb)"

            Case SyvonixDAL.Query.eProvider.SqlServerProvider
                m_strDBDriver &= "SQL_LEGACY Server"
        End Select

        ' Server binaries are looked up under the ServerPath setting, and the common library under
        ' PhysicalAppPath plus "bin\". Both settings must end with a path separator for these
        ' concatenations to form valid paths.
        Dim oFileInfoList As New ArrayList
        oFileInfoList.Add(New FileInformation(oAVSSetting(AppSettings.eKey.ServerPath) & "BrisaTecServer.exe"))
        oFileInfoList.Add(New FileInformation(oAVSSetting(AppSettings.eKey.ServerPath) & "BrisaTecCtrl.dll"))
        oFileInfoList.Add(New FileInformation(oAVSSetting(AppSettings.eKey.ServerPath) & "SyvonixAPI.dll"))
        oFileInfoList.Add(New FileInformation(oAVSSetting(AppSettings.eKey.ServerPath) & "BrisaTecManager.exe"))
        oFileInfoList.Add(New FileInformation(oAVSSetting(AppSettings.eKey.ServerPath) & "AVTasksManager.exe"))
        oFileInfoList.Add(New FileInformation(oAVSSetting(AppSettings.eKey.PhysicalAppPath) & "bin\BrisaTecCmn.dll"))
        oFileInfoList.Add(New FileInformation(oAVSSetting(AppSettings.eKey.ServerPath) & "DataInverter.exe"))
        oFileInfoList.Add(New FileInformation(oAVSSetting(AppSettings.eKey.ServerPath) & "XlsGen.dll"))
        oFileInfoList.Add(New FileInformation(oAVSSetting(AppSettings.eKey.ServerPath) & "3DChartMu.ocx"))
        oFileInfoList.Add(New FileInformation(oAVSSetting(AppSettings.eKey.ServerPath) & "DundasWebChart.dll"))

        ' The order of additions to the ArrayList sets the row order in the repeater.
        rptVersion.DataSource = oFileInfoList
        rptVersion.DataBind()
    End Sub

End Class
