Imports System.Xml

Public Class ChartAsynch
    Inherits System.Web.UI.Page
    Private m_nAction As eAction = eAction.None
    Private m_MyTemplate As SyvonixChart.IChartTemplate = Nothing

    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance

    ''' <summary>
    ''' Values arrive as integers in the Action parameter; a number outside this list matches no
    ''' Case in Page_Load and runs nothing.
    ''' </summary>
    Private Enum eAction
        None = 0
        Save = 1
        Delete = 2
        LoadTemplate = 3
        AddNew = 4
        Reload = 5
        Update_ChartType = 10
        Update_ChartAxis = 11
        Update_ChartSeries = 12
        Update_ChartLegend = 13
        Update_ChartAnnotation = 14
        Update_ChartCustom = 15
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
        ' A missing Action compares equal to "" in VB, so the action stays None.
        If Request.Params("Action") <> "" Then
            m_nAction = CType(Request.Params("Action"), eAction)
            ' Save and Delete change stored templates and are honoured only for POST; any other
            ' method turns them into None.
            If Request.HttpMethod <> "POST" And (m_nAction = eAction.Save Or m_nAction = eAction.Delete) Then m_nAction = eAction.None
        End If

        ' LoadTemplate and AddNew replace the template wholesale. Only the other actions start
        ' from the cached template, or from the default when the cache holds none.
        If m_nAction <> eAction.LoadTemplate And m_nAction <> eAction.AddNew Then
            m_MyTemplate = CType(SyvonixCommon.WebCache.GetValue("ChartTemplate"), SyvonixChart.IChartTemplate)
            If IsNothing(m_MyTemplate) Then
                m_MyTemplate = SyvonixChart.ChartTemplateFactory.GetDefaultTemplate
            End If
        End If

        ' Every handler except None ends in BuildChart, which writes the response and ends it.
        Select Case m_nAction
            Case eAction.None
            Case eAction.Save
                SaveTemplate()
            Case eAction.Delete
                DeleteTemplate()
            Case eAction.Reload
                BuildChart()
            Case eAction.LoadTemplate
                LoadChartTemplate()
            Case eAction.AddNew
                AddNewTemplate()
            Case eAction.Update_ChartType
                Update_ChartType()
            Case eAction.Update_ChartAxis
                Update_ChartAxis()
            Case eAction.Update_ChartSeries
                Update_ChartSeries()
            Case eAction.Update_ChartLegend
                Update_ChartLegend()
            Case eAction.Update_ChartAnnotation
                Update_ChartAnnotation()
            Case eAction.Update_ChartCustom
                Update_ChartCustom()
        End Select
    End Sub

    ''' <summary>
    ''' Load the chart template
    ''' </summary>
    Private Sub LoadChartTemplate()
        ' Replaces the working template with the stored one of this id, so the edited cached
        ' template is discarded.
        Dim nChartTemplateId As Integer = CInt(Request.Params("id"))

        m_MyTemplate = SyvonixChart.ChartTemplateFactory.GetChartTemplate(nChartTemplateId)
        BuildChart()
    End Sub

    ''' <summary>
    ''' Update the chart type based on the web request parameters
    ''' </summary>
    Private Sub Update_ChartType()
        ' Parameters: t is the type, s the style, stck the stacking flag, stckSt the stack style
        ' and is3d the 3D flag. The changes reach the cache through BuildChart and reach storage
        ' only through a later Save.
        With m_MyTemplate.Definition
            .ChartType = CInt(Request.Params("t"))
            .Style = CInt(Request.Params("s"))
            .IsStack = SyvonixCommon.Converter.ToBoolean(Request.Params("stck"))
            .StackStyle = CInt(Request.Params("stckSt"))
            .Is3dView = SyvonixCommon.Converter.ToBoolean(Request.Params("is3d"))
        End With
        BuildChart()
    End Sub

    ''' <summary>
    ''' Update the chart axis based on the web request parameters
    ''' </summary>
    Private Sub Update_ChartAxis()
        Dim strAxisDefinition As String = Request.Params("x")
        Dim oXmlDocument As New XmlDocument
        ' With no resolver, loading the posted XML does not fetch external DTDs or entities.
        oXmlDocument.XmlResolver = Nothing

        ' The posted document must hold the X axis as its root's first child and the Y axis as its
        ' second; LoadXml throws on malformed text before any axis is touched.
        oXmlDocument.LoadXml(strAxisDefinition)
        m_MyTemplate.Definition.Axis(SyvonixChart.eAxis.X) = SyvonixChart.ChartTemplateFactory.GetChartAxis(oXmlDocument.DocumentElement.ChildNodes(0), SyvonixChart.eAxis.X)
        m_MyTemplate.Definition.Axis(SyvonixChart.eAxis.Y) = SyvonixChart.ChartTemplateFactory.GetChartAxis(oXmlDocument.DocumentElement.ChildNodes(1), SyvonixChart.eAxis.Y)
        BuildChart()
    End Sub

    ''' <summary>
    ''' Update the chart series based on the web request parameters
    ''' </summary>
    Private Sub Update_ChartSeries()
        Dim strFillEffectsDefinition As String = Request.Params("x")
        Dim oXmlDocument As New XmlDocument
        oXmlDocument.XmlResolver = Nothing

        oXmlDocument.LoadXml(strFillEffectsDefinition)
        m_MyTemplate.Definition.FillEffects = SyvonixChart.ChartTemplateFactory.GetFillEffects(oXmlDocument.DocumentElement)

        BuildChart()
    End Sub

    ''' <summary>
    ''' Update the chart legend based on the web request parameters
    ''' </summary>
    Private Sub Update_ChartLegend()
        Dim strLegendDefinition As String = Request.Params("x")
        Dim oXmlDocument As New XmlDocument
        oXmlDocument.XmlResolver = Nothing

        oXmlDocument.LoadXml(strLegendDefinition)
        m_MyTemplate.Definition.Legend = SyvonixChart.ChartTemplateFactory.GetLegend(oXmlDocument.DocumentElement)
        BuildChart()
    End Sub

    ''' <summary>
    ''' Update the chart annotatino based on the web request parameters
    ''' </summary>
    Private Sub Update_ChartAnnotation()
        Dim strAnnotationDefinition As String = Request.Params("x")
        Dim oXmlDocument As New XmlDocument
        oXmlDocument.XmlResolver = Nothing

        oXmlDocument.LoadXml(strAnnotationDefinition)
        m_MyTemplate.Definition.Annotation = SyvonixChart.ChartTemplateFactory.GetAnnotation(oXmlDocument.DocumentElement)
        BuildChart()
    End Sub

    ''' <summary>
    ''' Update the custom chart template property
    ''' </summary>
    Private Sub Update_ChartCustom()
        ' Only the image format changes here; the custom template file itself is set by the import
        ' on the custom page.
        m_MyTemplate.ImageFormat = CType(Request.Params("imgType"), SyvonixChart.eImageFormat)
        BuildChart()
    End Sub

    ''' <summary>
    ''' Add a new chart template to the collection
    ''' </summary>
    Private Sub AddNewTemplate()
        ' Starts from a fresh default template; nothing is stored until a later Save.
        m_MyTemplate = SyvonixChart.ChartTemplateFactory.GetDefaultTemplate
        BuildChart()
    End Sub

    ''' <summary>
    ''' Name and save the new chart template in the base
    ''' </summary>
    Private Sub SaveTemplate()
        ' The name comes from n and the save level from aT; ApplyTo is what the builder page later
        ' exposes as saveLevel.
        m_MyTemplate.Name = Request.Params("n")
        m_MyTemplate.ApplyTo = CInt(Request.Params("aT"))
        ' On failure the client gets an err attribute holding the HTML-encoded exception message,
        ' or "Unknown error" when the template recorded none. On success it gets newId with the
        ' saved template's Id.
        If Not m_MyTemplate.Save Then
            Dim strError As String = "Unknown error"
            If Not IsNothing(m_MyTemplate.LastException) Then
                strError = m_MyTemplate.LastException.Message
            End If
            strError = String.Format(" err=""{0}""", SyvonixCommon.Converter.HTMLEncode(strError))
            BuildChart(strError)
            Exit Sub
        End If
        Dim strNewTag As String = String.Format(" newId=""{0}""", m_MyTemplate.Id)
        BuildChart(strNewTag)
    End Sub

    ''' <summary>
    ''' Delete the current chart template from the base
    ''' </summary>
    Private Sub DeleteTemplate()
        ' Failures are reported the same way as in SaveTemplate.
        If Not m_MyTemplate.Delete Then
            Dim strError As String = "Unknown error"
            If Not IsNothing(m_MyTemplate.LastException) Then
                strError = m_MyTemplate.LastException.Message
            End If
            strError = String.Format(" err=""{0}""", SyvonixCommon.Converter.HTMLEncode(strError))
            BuildChart(strError)
            Exit Sub
        End If
        ' After a delete, the user's first remaining template becomes current and is sent as
        ' selId. With none left, selId is -1 and the cached template becomes Nothing, so
        ' GenerateChartFile returns an empty string and the next request falls back to the
        ' default.
        Dim oChartTemplateCollection As SyvonixChart.IChartTemplateCollection = SyvonixChart.ChartTemplateFactory.GetChartTemplateCollection(SyvonixCommon.AppContext.GetUser)
        If oChartTemplateCollection.Count > 0 Then
            m_MyTemplate = oChartTemplateCollection.Item(0)
        Else
            m_MyTemplate = Nothing
        End If
        Dim nSelectedTemplateId As Integer = -1
        If Not IsNothing(m_MyTemplate) Then
            nSelectedTemplateId = m_MyTemplate.Id
        End If
        Dim strNewTag As String = String.Format(" selId=""{0}""", nSelectedTemplateId)
        BuildChart(strNewTag)
    End Sub

    ''' <summary>
    ''' Generate the chart file and its representation to HTML
    ''' </summary>
    Private Sub BuildChart(Optional ByVal Attributes As String = "")
        ' Caching first lets the property pages, which read "ChartTemplate" from the web cache,
        ' see the edited template even when rendering fails.
        SyvonixCommon.WebCache.SetValue("ChartTemplate", m_MyTemplate)
        Dim strHtml As String = GenerateChartFile()
        Response.Clear()
        ' The chart HTML is HTML-encoded inside an r element, so the client can read attributes
        ' such as err, newId or selId alongside it. Response.End stops the rest of the page.
        Response.Write("<r" & Attributes & ">" & SyvonixCommon.Converter.HTMLEncode(strHtml) & "</r>")
        Response.End()
    End Sub

    ''' <summary>
    ''' Generate the file that represent the chart template
    ''' </summary>
    Private Function GenerateChartFile() As String
        If IsNothing(m_MyTemplate) Then
            Return String.Empty
        End If
        ' The result is cast to the concrete ChartBuilder class; a Nothing from GetChartBuilder
        ' stays Nothing and yields the message below.
        Dim oChartBuilder As SyvonixChart.ChartBuilder = CType(GetChartBuilder(), SyvonixChart.ChartBuilder)
        If IsNothing(oChartBuilder) Then
            Return "Cannot obtain the chart builder"
        End If

        ' The preview plots the sample data in ChartExample.xml under the install directory, not
        ' user data, at a fixed 420 by 350 size.
        oChartBuilder.Data = SyvonixChart.ChartDataFactory.FromXmlFile(AppSettings(SyvonixCommon.AppSettings.eKey.InstallDir) & "Pages\Analyse\BuildChart\ChartExample.xml", Nothing)
        oChartBuilder.Template = m_MyTemplate
        oChartBuilder.TemporaryDirectoryPath = SyvonixCommon.AppContext.GetTempDirectory
        oChartBuilder.ChartHeight = 350
        oChartBuilder.ChartWidth = 420
        If oChartBuilder.CreateGraph Then
            ' The image is written to the temp directory; the returned HTML refers to it through a
            ' URL that climbs three levels from this page.
            Dim strDirectoryPath As String = "../../.." & SyvonixCommon.AppContext.GetPathAsUrl(SyvonixCommon.AppContext.GetTempDirectory)
            Return oChartBuilder.ToHTML(strDirectoryPath)
        Else
            ' Build errors come back as text inside the r element, not as an err attribute.
            If IsNothing(oChartBuilder.LastException) Then
                Return "Unknown error"
            End If
            Return oChartBuilder.LastException.Message
        End If
    End Function

    ''' <summary>
    ''' Obtain the chart builder engine
    ''' </summary>
    Private Function GetChartBuilder() As SyvonixChart.IChartBuilder
        ' The engine comes from the application setting, except that a Custom template uses its
        ' own ChartEngine, which the custom page's import stamps.
        Dim nChartEngine As Integer = CType(AppSettings(SyvonixCommon.AppSettings.eKey.CHART_ENGINE), Integer)
        If m_MyTemplate.TemplateType = SyvonixChart.eTemplateType.Custom Then
            nChartEngine = m_MyTemplate.ChartEngine
        End If

        Select Case nChartEngine
            Case SyvonixChart.eChartEngine.Nevron
                Return New SyvonixChart.ChartToNevron
            Case SyvonixChart.eChartEngine.Dundas
                Return New SyvonixChart.ChartToDundas
            ' Any other engine value gives Nothing, which GenerateChartFile reports as "Cannot
            ' obtain the chart builder".
            Case Else
        End Select
        Return Nothing
    End Function

End Class
