Imports SyvonixCommon.FileSystem.Path

Partial Public Class ExportCenter
    Inherits System.Web.UI.Page

#Region "Webcontrol declaration"

#End Region
#Region "Private declaration"

    '!! Do not rename this variable
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    '!! Do not rename this variable
    Protected m_strFileName As String = String.Empty
    '!! Do not rename this variable
    Protected m_strOnLoad As String = "loadPage();"
    '!! Do not rename this variable
    Protected m_strJsCall As String = String.Empty

    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance
    Private m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser()
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

#End Region
#Region "Initialisation"
    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Cet appel de méthode est requis par le Concepteur Web Form.
        'Ne le modifiez pas à l'aide de l'éditeur de code.
        InitializeComponent()
    End Sub
#End Region
#Region "Page_Load"
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim MyCompany As SyvonixUsers.Company = m_MyUser.CompanyInfo
        VBaselineExportCenter.Title = m_MyTranslation("frmDownloadCenter")
        VBaselineExportCenter.IconSrc = "../../../Styles/Images/Icon32x/ExportCenter.png"

        ' The type defaults to UsersList when "eT" is absent. Otherwise Val parses it, so "eT=-2"
        ' selects ActivityReport and "eT=99" selects Custom. Text such as "abc" parses to 0, which
        ' matches no Case and leaves strFile empty.
        Dim eType As eExportType = eExportType.UsersList
        If Request.Params("eT") <> String.Empty Then
            eType = CType(Val(Request.Params("eT")), Global.BrisaTec.ExportCenter.eExportType)
        End If

        Dim strFile As String = String.Empty

        Select Case eType
            Case eExportType.UsersList
                ' UsersList writes a new temporary .xls file through csCompanyImportExport before
                ' the URL is built below.
                strFile = SyvonixCommon.AppContext.GetTempFile(".xls")
                Dim MyCompanyImportExport As New csCompanyImportExport(strFile)
                MyCompanyImportExport.Export()
            Case eExportType.ActivityReport
                ' The "aRpt" name is joined to the temp directory with a backslash. A name such as
                ' "..\x.xls" resolves outside that directory, and the request is rejected with
                ' HTTP 400.
                strFile = String.Concat(SyvonixCommon.AppContext.GetTempDirectory, "\", Request.Params("aRpt"))
                If Not IsInsideFolder(SyvonixCommon.AppContext.GetTempDirectory, strFile) Then
                    Throw New System.Web.HttpException(400, "Invalid file name")
                End If
            Case eExportType.Custom
                ' Unlike ActivityReport, no separator is inserted here, so "fName" is appended
                ' directly to the temp directory string before the same containment check runs.
                strFile = SyvonixCommon.AppContext.GetTempDirectory() & Request.Params("fName")
                If Not IsInsideFolder(SyvonixCommon.AppContext.GetTempDirectory(), strFile) Then
                    Throw New System.Web.HttpException(400, "Invalid file name")
                End If
        End Select


        ' The URL is made relative three levels up, and each ".xls" and ".zip" occurrence is
        ' removed. For example, a temp path mapped to "/temp/abc.xls" becomes "../../../temp/abc".
        m_strFileName = String.Concat("../../..", SyvonixCommon.AppContext.GetPathAsUrl(strFile).Replace(".xls", String.Empty))
        m_strFileName = m_strFileName.Replace(".zip", String.Empty)
    End Sub

    ''' <summary>
    ''' Both paths are resolved with GetFullPath, so ".." segments collapse before comparing. An
    ''' empty base means the current directory. The trailing separator prevents "C:\Temp2\a" from
    ''' passing as inside "C:\Temp". The prefix comparison ignores case.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal BaseFolder As String, ByVal FilePath As String) As Boolean
        Dim strBase As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(BaseFolder), ".", BaseFolder))
        If Not strBase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            strBase &= System.IO.Path.DirectorySeparatorChar
        End If
        Dim strFull As String = System.IO.Path.GetFullPath(FilePath)
        Return strFull.StartsWith(strBase, StringComparison.OrdinalIgnoreCase)
    End Function
#End Region
#Region "eExportType"
    ''' <summary>
    ''' These numeric values are what the "eT" request parameter carries.
    ''' </summary>
    Public Enum eExportType As Integer
        ActivityReport = -2
        UsersList = -1
        Custom = 99
    End Enum
#End Region

End Class
