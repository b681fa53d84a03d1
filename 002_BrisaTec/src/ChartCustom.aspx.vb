''' <summary>
''' Imports a chart template file and builds the image-format option list. Page_Load takes the
''' template from the web cache or the default, builds the options and picks the file extension from
''' the configured chart engine; the Import action then runs LoadTemplateFile. That saves the upload
''' under a temp path, marks the template Custom, loads the file, stamps the configured engine and
''' caches the template again. Failures set m_nErrorId to -1 and fill m_strErrorDescription.
''' </summary>
Public Class ChartCustom
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents MyInputFile As System.Web.UI.HtmlControls.HtmlInputFile
    Private designerPlaceholderDeclaration As System.Object

    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance

    Protected m_nAction As eAction = eAction.None
    Protected m_MyTranslation As SyvonixCommon.Translation = SyvonixCommon.AppContext.GetTranslation
    ''' <summary>
    ''' 0 means no error; LoadTemplateFile sets -1 on either failure.
    ''' </summary>
    Protected m_nErrorId As Integer = 0
    Protected m_strErrorDescription As String = String.Empty
    Protected m_strFileExt As String = String.Empty
    Protected m_strImageFormatOptions As String = String.Empty

    Private m_MyTemplate As SyvonixChart.IChartTemplate = Nothing
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance

    Enum eAction
        None = 0
        [Import] = 1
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
        m_MyTemplate = CType(SyvonixCommon.WebCache.GetValue("ChartTemplate"), SyvonixChart.IChartTemplate)
        If IsNothing(m_MyTemplate) Then
            m_MyTemplate = SyvonixChart.ChartTemplateFactory.GetDefaultTemplate
        End If
        ' PNG and JPEG are offered for every engine. The option whose value equals the ImageFormat
        ' parameter is marked selected, and a missing parameter converts to 0.
        m_strImageFormatOptions = csFormatting.GetSelectOption(SyvonixChart.eImageFormat.PNG, "PNG", CType(Request.Params("ImageFormat"), Integer) = SyvonixChart.eImageFormat.PNG, "")
        m_strImageFormatOptions &= csFormatting.GetSelectOption(SyvonixChart.eImageFormat.JPEG, "JPEG", CType(Request.Params("ImageFormat"), Integer) = SyvonixChart.eImageFormat.JPEG, "")
        ' FLASH and SVG are added only when the configured engine is Dundas.
        If AppSettings(SyvonixCommon.AppSettings.eKey.CHART_ENGINE) = SyvonixChart.eChartEngine.Dundas Then
            m_strImageFormatOptions &= csFormatting.GetSelectOption(SyvonixChart.eImageFormat.FLASH, "FLASH", CType(Request.Params("ImageFormat"), Integer) = SyvonixChart.eImageFormat.FLASH, "")
            m_strImageFormatOptions &= csFormatting.GetSelectOption(SyvonixChart.eImageFormat.SVG, "SVG", CType(Request.Params("ImageFormat"), Integer) = SyvonixChart.eImageFormat.SVG, "")
        End If
        ' A missing action compares equal to String.Empty, leaving None.
        If Request.Params("action") <> String.Empty Then
            m_nAction = CType(Request.Params("action"), eAction)
        End If

        ' Nevron uploads are saved with .nsv and every other engine's with .xml, so the temp
        ' file's extension matches the configured engine.
        If AppSettings(SyvonixCommon.AppSettings.eKey.CHART_ENGINE) = SyvonixChart.eChartEngine.Nevron Then
            m_strFileExt = ".nsv"
        Else
            m_strFileExt = ".xml"
        End If

        Select Case m_nAction
            Case eAction.None
            Case eAction.Import
                LoadTemplateFile()
        End Select
    End Sub

    ''' <summary>
    ''' Load the uploaded file as a chart template file
    ''' </summary>
    Private Sub LoadTemplateFile()
        ' Reports the system cannot-save-uploaded-file error when the file input control is
        ' absent.
        If IsNothing(MyInputFile) Then
            Dim oError As csError = New csError(csError.eCustomError.eSystem_CANNOT_SAVE_UPLOADED_FILE, "", "")
            m_nErrorId = -1
            m_strErrorDescription = oError.MessageForJS
            Exit Sub
        End If
        ' GetTempFile receives the engine-specific extension chosen in Page_Load, which sets it
        ' before calling this method.
        Dim strFilePath As String = SyvonixCommon.AppContext.GetTempFile(m_strFileExt)
        If Not SyvonixCommon.FileIO.SaveUploadedFile(MyInputFile, strFilePath) Then
            m_nErrorId = -1
            m_strErrorDescription = "Cannot save the file"
            Exit Sub
        End If

        m_MyTemplate.TemplateType = SyvonixChart.eTemplateType.Custom
        m_MyTemplate.LoadTemplateFile(strFilePath)
        ' The engine is stamped after loading; ChartAsynch's GetChartBuilder uses it for Custom
        ' templates instead of the application setting.
        m_MyTemplate.ChartEngine = CType(AppSettings(SyvonixCommon.AppSettings.eKey.CHART_ENGINE), SyvonixChart.eChartEngine)

        ' Caching makes the imported template the one that the other chart pages and ChartAsynch
        ' load next.
        SyvonixCommon.WebCache.SetValue("ChartTemplate", m_MyTemplate)
    End Sub

End Class
