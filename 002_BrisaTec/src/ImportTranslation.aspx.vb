''' <summary>
''' Receives an uploaded translation spreadsheet and imports it into the language given by the
''' request. On a postback, ImportTranslation calls UploadTranslation, which copies the posted bytes
''' into a new temporary .xls file and returns its path. If the upload fails, UploadTranslation sets
''' the error fields and returns an empty string instead. Only with a path does ImportTranslation
''' build a Translation for nLanguageId and import the file. The outcome lands in m_nErrorId and
''' m_strErrorDescription, either as a translated success message or as an HTML-encoded failure.
''' </summary>
Public Class LanguageImportation
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents MyTranslatedFile As System.Web.UI.HtmlControls.HtmlInputFile
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    Protected m_nActionId As Integer = 0
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If IsPostBack Then
            Me.ImportTranslation()
        End If
    End Sub

    Private Sub ImportTranslation()
        ' Marked before the upload, so it is 1 after any postback, whatever the outcome.
        Me.m_nActionId = 1
        Dim strfilePath As String = Me.UploadTranslation
        ' An empty path means UploadTranslation already recorded the error, so nothing more is set
        ' here.
        If strfilePath <> String.Empty Then
            Dim objTranslation As SyvonixCommon.Translation = New SyvonixCommon.Translation(CType(request.Params("nLanguageId"), Integer))
            If objTranslation.Import(strFilePath) = True Then
                Me.m_nErrorId = 0
                ' The success text is looked up in the current user's translation, not the
                ' language being imported.
                Me.m_strErrorDescription = Me.m_MyTranslation("MsgImportationSuccess")
            Else
                Me.m_nErrorId = -1
                If IsNothing(objTranslation.LastException) = False Then
                    Me.m_strErrorDescription = System.Web.HttpUtility.HtmlEncode(objTranslation.LastException.Message)
                Else
                    Me.m_strErrorDescription = New csError(csError.eCustomError.eUNKNOWN, "", "").MessageForJS
                End If
            End If
        End If
    End Sub

    Private Function UploadTranslation() As String
        If IsNothing(Me.MyTranslatedFile) Then
            Dim oErr As csError = New csError(csError.eCustomError.eSystem_CANNOT_SAVE_UPLOADED_FILE, "", "")
            Me.m_nErrorId = -1
            Me.m_strErrorDescription = oErr.MessageForJS
            Return String.Empty
        End If

        Dim postedFile As System.Web.HttpPostedFile = Me.MyTranslatedFile.PostedFile
        Dim FileImage() As Byte = Nothing

        ' The buffer is sized to the whole upload: 1024 bytes give indices 0 to 1023, and an empty
        ' upload gives an empty array.
        ReDim FileImage(postedFile.ContentLength - 1)
        postedFile.InputStream.Read(FileImage, 0, postedFile.ContentLength)

        ' The file is always saved with a .xls extension, whatever the uploaded file was called.
        Dim strFilePath As String = SyvonixCommon.AppContext.GetTempFile(".xls")
        Dim objError As csError = mdUsefull.SaveUploadedFile(strFilePath, FileImage)

        If objError.ErrorType <> csError.eCustomError.e_No_Error Then
            Me.m_nErrorId = -1
            Me.m_strErrorDescription = objError.MessageForJS
            Return String.Empty
        Else
            Return strFilePath
        End If
    End Function
End Class
