Imports System.Xml
Imports System.IO
Imports SyvonixAPI
Imports SyvonixCommon

''' <summary>
''' Page that shows one folder under a configured root as an XML listing for a client-side explorer.
''' On POST it can also create, rename or delete an item in that folder. The protected fields hold
''' what Page_Load leaves for the page to render.
''' </summary>
Public Class OpenExplorerIFrame
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

#Region "Attributes"

    ''' <summary>
    ''' Path relative to the chosen root, as sent by the client. It is reset to "" whenever the
    ''' resolved folder falls outside the root.
    ''' </summary>
    Protected m_strPath As String = String.Empty
    Protected m_strUrl As String = String.Empty
    Protected m_strSelDirName As String = String.Empty
    ''' <summary>
    ''' URL of the temporary XML listing that ShowFolderContent writes.
    ''' </summary>
    Protected m_strXmlFileName As String = String.Empty
    Protected m_strIconFile As String = String.Empty
    Protected m_MyTranslation As Translation = AppContext.GetTranslation()
    ''' <summary>
    ''' Picks the root folder, the icon and the listing filter. A value not handled by Page_Load's
    ''' Select sets m_nErrorId to -1 and skips both the listing and any item operation.
    ''' </summary>
    Protected m_nFileType As csExplorer.eFileType = csExplorer.eFileType.SyvonixSurvey
    Protected m_strNewItemName As String = String.Empty

    ''' <summary>
    ''' 0 on success and -1 after a rejected request or a failed item operation.
    ''' m_strErrorDescription carries a message only for the errors raised through csError.
    ''' </summary>
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty

    Private m_MyUser As SyvonixUsers.User = SyvonixCommon.AppContext.GetUser()
    '-> Application Settings
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance()
    Protected AppHelper As WebAppHelper = WebAppHelper.GetInstance()

#End Region

#Region " Windows Form Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Put user code to initialize the page here
        Dim DirectoryPath As String
        If Not Page.IsPostBack Then
            ' A first load reads lastPath, while postbacks read sPath, so the client has to send
            ' the current relative path under that name.
            m_strPath = Request.Params("lastPath")
        Else
            m_strPath = Request.Params("sPath")
        End If

        If IsNothing(m_strPath) Then
            m_strPath = ""
        End If

        ' TypeOfFile is converted implicitly, and FileType replaces it whenever it is non-empty.
        m_nFileType = Request.Params("TypeOfFile")
        If Request.Params("FileType") <> "" Then
            'FileType is more "important" than TypeOfFile since shared
            m_nFileType = CInt(Request.Params("FileType"))
        End If

        Dim rootDirecrory As String = ""
        Select Case m_nFileType
            Case CsExplorer.eFileType.SyvonixSurvey, CsExplorer.eFileType.DIMENSION, CsExplorer.eFileType.LayOut, CsExplorer.eFileType.All

                'Define the Default Directory
                rootDirecrory = AppSettings(SyvonixCommon.AppSettings.eKey.QuestionnairesFolder)

                ' User Id 1 always uses the configured questionnaires folder. Any other user whose
                ' SurveyDirectory is set is rooted there instead.
                If (m_MyUser.Id <> 1) And m_MyUser.SurveyDirectory <> String.Empty Then
                    rootDirecrory = m_MyUser.SurveyDirectory
                End If

                'Define the Icon for the file
                m_strIconFile = "QesFile.png"
                'If it's too the tree control for the multilifile modal
                If m_nFileType = CsExplorer.eFileType.DIMENSION Then
                    m_strIconFile = "Dimension.png"
                End If

                'This variable is to acces for the files
                m_strUrl = ""

            Case CsExplorer.eFileType.Images
                'Define the Default Directory
                rootDirecrory = AppSettings(SyvonixCommon.AppSettings.eKey.AV_RootPath) & "UserResources\EmailResources\"
                ' The images root is created on first use, so the listing and item operations
                ' below have a folder to work in.
                If Not System.IO.Directory.Exists(rootDirecrory) Then
                    BrisaTec.CreateFolder(rootDirecrory)
                End If

                'Define the Icon for the file
                m_strIconFile = "ImageFile.png"

            Case Else
                ' An unsupported type gets no listing and no item operation.
                m_nErrorId = -1
                Exit Sub

        End Select

        'If we are manager folder
        DirectoryPath = rootDirecrory & m_strPath
        ' Example: root C:\Q\ with sPath "..\Other" resolves to C:\Other\, which fails the check,
        ' so the page falls back to the root with m_strPath "". The root itself passes because
        ' AllowBase is True.
        If Not IsInsideFolder(rootDirecrory, DirectoryPath, True) Then
            m_strPath = ""
            DirectoryPath = rootDirecrory
        End If

        'If we are manager item (new, rename, delete)
        If Request.HttpMethod = "POST" And (Request.Params("OldItemName") <> "" Or Request.Params("NewItemName") <> "") Then
            ' ManageItem runs before ShowFolderContent, so the listing written afterwards already
            ' reflects the create, rename or delete.
            ManageItem(DirectoryPath, Request.Params("OldItemName"), Request.Params("NewItemName"))
        End If

        ShowFolderContent(rootDirecrory, DirectoryPath)
    End Sub

    ''' <summary>
    ''' Resolves the folder to display, optionally one level up, and derives the selected folder
    ''' name and the images URL. It then writes that folder's content to a new temporary XML file.
    ''' </summary>
    Private Sub ShowFolderContent(ByVal RootDirecrory As String, ByVal CompletedPath As String)

        If Request.Params("isBack") = "true" Then
            ' CompletedPath ends with "\", so GetParent returns the folder itself and .Parent
            ' returns its parent. For example, C:\Q\A\B\ becomes C:\Q\A\.
            CompletedPath = Directory.GetParent(CompletedPath).Parent.FullName & "\"
            ' The parent comes back with "/" while the root setting may hold "\": both are compared with "\".
            m_strPath = CompletedPath.Replace("/", "\").Replace(RootDirecrory.Replace("/", "\"), "")
            ' Going up from the root would leave it, so the root is kept instead.
            If Not IsInsideFolder(RootDirecrory, CompletedPath, True) Then
                CompletedPath = RootDirecrory
                m_strPath = ""
            End If
        End If

        ' At the root there is no selected folder name. Otherwise the name is the last segment:
        ' for C:\Q\A\B\ the parent C:\Q\A\ is stripped and the remaining backslashes removed,
        ' giving "B".
        If CompletedPath.Replace("/", "\") <> RootDirecrory.Replace("/", "\") Then
            Dim TempDirectory As String = Directory.GetParent(CompletedPath).Parent.FullName & "\"
            m_strSelDirName = CompletedPath.Replace("/", "\").Replace(TempDirectory.Replace("/", "\"), "")
            m_strSelDirName = m_strSelDirName.Replace("\", "")
        Else
            m_strSelDirName = ""
        End If

        'Replacement of the backslash by slash
        If m_nFileType = CsExplorer.eFileType.Images Then
            ' Images are served from a fixed web-relative path, so the relative path is appended
            ' with forward slashes.
            m_strUrl = "../../UserResources/EmailResources/" & m_strPath.Replace("\", "/")
        End If

        ' Each request writes a fresh temp file, and m_strXmlFileName is its URL two levels up
        ' from this page.
        Dim strXmlPath As String = AppContext.GetTempFile(".xml")
        m_strXmlFileName = "../../" & AppContext.GetPathAsUrl(strXmlPath)
        csExplorer.WriteDirContentInXml(CompletedPath, strXmlPath, m_nFileType, True)

    End Sub

    ''' <summary>
    ''' Chooses the operation from which names are non-empty. A new name alone creates a folder,
    ''' both names rename, and an old name alone deletes. Both empty does nothing.
    ''' </summary>
    Private Sub ManageItem(ByVal CompletedPath As String, ByVal OldItemName As String, ByVal NewItemName As String)

        If IsNothing(OldItemName) Then
            OldItemName = ""
        End If

        If IsNothing(NewItemName) Then
            NewItemName = ""
        End If

        m_strNewItemName = NewItemName

        Dim NewItemPath As String = CompletedPath & NewItemName
        Dim OldItemPath As String = CompletedPath & OldItemName

        ' Names are appended to the folder path, so a name such as "..\x" or an absolute path
        ' would resolve elsewhere. Each non-empty name must resolve strictly inside the folder,
        ' and AllowBase False also rejects the folder itself, as with ".".
        If (NewItemName <> "" AndAlso Not IsInsideFolder(CompletedPath, NewItemPath, False)) OrElse _
           (OldItemName <> "" AndAlso Not IsInsideFolder(CompletedPath, OldItemPath, False)) Then
            m_nErrorId = -1
            Exit Sub
        End If

        'If "OldItemName" is empty is a new folder or file
        If OldItemName = "" And NewItemName <> "" Then
            CreateNewFolder(NewItemPath)
        ElseIf OldItemName <> "" And NewItemName <> "" Then
            RenameItem(OldItemPath, NewItemPath)
        ElseIf OldItemName <> "" And NewItemName = "" Then
            '"NewNameItem" is empty is to delete a folder or a file
            DeleteItem(OldItemPath)
        End If
    End Sub

    ''' <summary>
    ''' Refuses when a folder or file already has that name, reporting through csError and
    ''' m_nErrorId. Otherwise it creates the folder and logs it.
    ''' </summary>
    Private Sub CreateNewFolder(ByVal FolderPath As String)

        If Directory.Exists(FolderPath) Or File.Exists(FolderPath) Then
            Dim MyError As New csError(csError.eCustomError.eSystem_CANNOT_CREATE_FOLDER, "BrisaTec.OpenExplorerIFrame.aspx.vb", "Risk of duplicate item")
            MyError.TreatError(csLog.eType.Warnings)

            m_strErrorDescription = MyError.MessageForJS
            m_nErrorId = -1
            Exit Sub
        End If

        CreateFolder(FolderPath)
        csLog.Trace(csLog.eType.Infos, "Create new folder", "Create folder " & FolderPath, "BrisaTec.OpenExplorerIFrame.aspx.vb.CreateNewFolder()")
    End Sub

    ''' <summary>
    ''' The target name must be free. The source may be a folder or a file, and a missing source is
    ''' reported as an error instead of being moved.
    ''' </summary>
    Private Sub RenameItem(ByVal OldItemPath As String, ByVal NewItemPath As String)

        If Directory.Exists(NewItemPath) Or File.Exists(NewItemPath) Then
            Dim MyError As New csError(csError.eCustomError.eSystem_CANNOT_RENAME_FILE_OR_FOLDER, _
                                       "BrisaTec.OpenExplorerIFrame.aspx.vb.RenameItem()", _
                                       "Cannot rename the item cause risk of duplicate name")
            MyError.TreatError(csLog.eType.Warnings)

            m_strErrorDescription = MyError.MessageForJS
            m_nErrorId = -1
            Exit Sub
        End If

        If Directory.Exists(OldItemPath) Then
            Directory.Move(OldItemPath, NewItemPath)
            csLog.Trace(csLog.eType.Infos, "Rename the folder", "Rename folder " & OldItemPath & " to " & NewItemPath, _
                  "BrisaTec.OpenExplorerIFrame.aspx.vb.RenameItem()")
        ElseIf File.Exists(OldItemPath) Then
            File.Move(OldItemPath, NewItemPath)
            csLog.Trace(csLog.eType.Infos, "Rename the file", "Rename file " & OldItemPath & " to " & NewItemPath, _
                  "BrisaTec.OpenExplorerIFrame.aspx.vb.RenameItem()")
        Else
            Dim MyError As New csError(csError.eCustomError.eSystem_CANNOT_RENAME_FILE_OR_FOLDER, "BrisaTec.OpenExplorerIFrame.aspx.vb.RenameItem()", _
                                       "Cannot rename the item cause don't find it")
            MyError.TreatError(csLog.eType.Warnings)

            m_strErrorDescription = MyError.MessageForJS
            m_nErrorId = -1
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Returns True when ItemPath resolves under BaseFolder, comparing full paths
    ''' case-insensitively. The base gets exactly one trailing separator, so C:\Q\ does not match
    ''' C:\Qx\. With AllowBase the item also gets one, so the base itself matches; without it the
    ''' item must be longer than the base. Empty paths resolve to the current directory, and any
    ''' exception during resolution returns False.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal BaseFolder As String, ByVal ItemPath As String, ByVal AllowBase As Boolean) As Boolean
        Try
            Dim strBase As String = Path.GetFullPath(If(BaseFolder = "", ".", BaseFolder)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim strItem As String = Path.GetFullPath(If(ItemPath = "", ".", ItemPath))
            If AllowBase Then
                strItem = strItem.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            End If
            Return strItem.StartsWith(strBase, StringComparison.OrdinalIgnoreCase) AndAlso _
                   (AllowBase OrElse strItem.Length > strBase.Length)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Handles both folders and files. A name that matches neither is reported as an error.
    ''' </summary>
    Private Sub DeleteItem(ByVal ItemPath As String)

        If Directory.Exists(ItemPath) Then
            BrisaTec.DeleteFolder(ItemPath, True)
            csLog.Trace(csLog.eType.Infos, "Delete folder", "Delete the folder " & ItemPath, "BrisaTec.OpenExplorerIFrame.aspx.vb.DeleteItem()")
        ElseIf File.Exists(ItemPath) Then
            BrisaTec.DeleteFile(ItemPath, True)
            csLog.Trace(csLog.eType.Infos, "Delete file", "Delete the file " & ItemPath, "BrisaTec.OpenExplorerIFrame.aspx.vb.DeleteItem()")
        Else
            Dim MyError As New csError(csError.eCustomError.eSystem_CANNOT_DELETE_FILE_OR_FOLDER, "BrisaTec.OpenExplorerIFrame.aspx.vb.DeleteItem()", "Cannot delete the item cause don't find it")
            MyError.TreatError(csLog.eType.Warnings)

            m_strErrorDescription = MyError.MessageForJS
            m_nErrorId = -1
            Exit Sub
        End If

    End Sub

End Class
