''' <summary>
''' Imports an uploaded spreadsheet through csCompanyImportExport when the request's action
''' parameter selects UPLOAD. ImportList gets a temporary .xls path and UploadFile writes the posted
''' bytes there. csCompanyImportExport then imports that file, with an enable flag taken from the
''' request. A failure at either step sets m_nErrorId to -1 and puts a message in
''' m_strErrorDescription; success leaves both at their defaults.
''' </summary>
Public Class ImportUsersIFrame
    Inherits System.Web.UI.Page

    Public Enum eAction
        NONE = 0
        UPLOAD
    End Enum

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents UserFile As System.Web.UI.HtmlControls.HtmlInputFile

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Protected m_nAction As eAction = eAction.NONE
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = ""
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance()
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

#Region "Private Methods"

#Region "Page_Load"

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Me.Request.Params("action") <> "" Then
            ' The numeric text converts to the enum, so "1" selects UPLOAD and "0" selects NONE;
            ' non-numeric text makes the conversion throw.
            Me.m_nAction = CType(Me.Request.Params("action"), eAction)
        End If

        ' Only UPLOAD does any work; NONE, the default when action is absent, just renders the
        ' page.
        Select Case Me.m_nAction
            Case eAction.UPLOAD
                Me.ImportList()
        End Select
    End Sub
#End Region

#Region "ImportList"

    Private Sub ImportList()
        Dim strFilePath As String = SyvonixCommon.AppContext.GetTempFile(".xls")
        ' UploadFile has already set the error fields when it returns False.
        If Me.UploadFile(strFilePath) = False Then Return
        Dim ie As csCompanyImportExport = New csCompanyImportExport(strFilePath)
        ' Any non-empty chkEnable value counts as checked.
        Dim chkEnable As Boolean = (Me.Request.Params("chkEnable") <> "")
        If (ie.Import(chkEnable) = False) Then
            Dim strException As String = ""
            If IsNothing(ie.LastException) = False Then
                strException = System.Web.HttpUtility.HtmlEncode(ie.LastException.Message)
            End If
            Dim oErr As csError = New csError(csError.eCustomError.eUNKNOWN, "", "")
            ' The generic message comes first, followed by a line break and the encoded exception
            ' text, which is empty when there is no exception.
            Me.m_strErrorDescription = oErr.MessageForJS & "<br>" & strException
            Me.m_nErrorId = -1
        End If
    End Sub

    Private Function UploadFile(ByVal FilePath As String) As Boolean
        If IsNothing(Me.UserFile) = True Then
            Dim oErr As csError = New csError(csError.eCustomError.eSystem_CANNOT_SAVE_UPLOADED_FILE, "", "")
            Me.m_nErrorId = -1
            Me.m_strErrorDescription = oErr.MessageForJS
            Return False
        End If

        Dim postedFile As System.Web.HttpPostedFile = Me.UserFile.PostedFile
        ' The whole upload is read into one buffer of exactly ContentLength bytes; a zero-length
        ' upload gives an empty array.
        Dim iFileLength As Integer = postedFile.ContentLength
        Dim FileImage(iFileLength - 1) As Byte
        postedFile.InputStream.Read(FileImage, 0, iFileLength)
        ' Any "[fileExt]" token in the path is replaced by ".xls"; a path without the token is
        ' used unchanged.
        Dim objError As csError = mdUsefull.SaveUploadedFile(FilePath.Replace("[fileExt]", ".xls"), FileImage)

        If objError.ErrorType <> csError.eCustomError.e_No_Error Then
            Me.m_nErrorId = -1
            Me.m_strErrorDescription = objError.MessageForJS
            Return False
        End If
        Return True
    End Function

#End Region

#End Region

End Class
