Imports System.Drawing
Imports SyvonixChart

''' <summary>Chart templates as the builder saves them, and the stand-in renderer drawing them over the example data.</summary>
Public Class ChartTests

    Private Shared ReadOnly Folder As String = TestDatabase.Folder

    <Fact>
    Public Sub TemplateIsSavedReloadedAndDrawn()
        ' The default template becomes stacked columns with no legend. Its Y axis is read from XML
        ' with auto off, min 0, max 200 and unit 4.
        Dim template As IChartTemplate = ChartTemplateFactory.GetDefaultTemplate()
        template.Definition.ChartType = eChartType.Column
        template.Definition.IsStack = True
        template.Definition.Legend.Visible = False
        template.Definition.Axis(eAxis.Y) = ChartTemplateFactory.GetChartAxis(New Xml.XmlDocument() With {.InnerXml = "<axis t=""%"" auto=""0"" min=""0"" max=""200"" u=""4""/>"}.DocumentElement, eAxis.Y)
        template.Name = "Stacked"
        template.ApplyTo = 4
        Assert.True(template.Save())
        Dim loaded As IChartTemplate = ChartTemplateFactory.GetChartTemplate(template.Id)
        Assert.True(loaded.Definition.IsStack)
        Assert.Equal(200.0, loaded.Definition.Axis(eAxis.Y).ScaleMax)
        Assert.Contains(ChartTemplateFactory.GetChartTemplateCollection(New SyvonixUsers.User(1)), Function(t) t.Id = template.Id)
        ' Saving the reloaded template under a new name creates a new row with its own Id.
        loaded.Name = "Copy"
        Assert.True(loaded.Save())
        Assert.NotEqual(template.Id, loaded.Id)

        ' The chart is drawn at 200 by 200 into the test folder from the example XML data.
        Dim builder As New ChartToNevron() With {.Template = loaded, .TemporaryDirectoryPath = Folder, .ChartWidth = 200, .ChartHeight = 200,
            .Data = ChartDataFactory.FromXmlFile(FindExample(), Nothing)}
        Assert.True(builder.CreateGraph())
        ' ToHTML with prefix x embeds the image name after x/, and the regex takes it out so the
        ' file can be opened from Folder.
        Dim file As String = Folder & System.Text.RegularExpressions.Regex.Match(builder.ToHTML("x"), "x/([^""]+)").Groups(1).Value
        Using bmp As New Bitmap(file)
            ' Columns of the first category stack 32 + 38 + 35 = 105 on a 0-200 scale: the first series' colour is at the foot, white above 105
            Dim plotBottom As Integer = 12 + 200 - 64, x As Integer = 50 + (200 - 62) \ 8
            ' Color.FromArgb with &H4F81BD leaves alpha at 0. Or-ing in &HFF000000 makes the
            ' colour opaque before comparing it with GetPixel.
            Assert.Equal(Color.FromArgb(&H4F81BD).ToArgb() Or &HFF000000, bmp.GetPixel(x, plotBottom - 5).ToArgb())
            ' The point checked is 148 - 136 * 120 \ 200 = 148 - 81 = 67.
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(x, plotBottom - 136 * 120 \ 200).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub UpdateWithNoCachedTemplateChangesTheDefaultOne()
        ' ChartAsynch after the session's template was deleted: the chart type tab shows the default template, and a change applies to it
        SyvonixCommon.AppSettings.GetInstance()(SyvonixCommon.AppSettings.eKey.InstallDir) = Path.Combine(TestDatabase.Root, "002_BrisaTec", "src") & "/"
        SyvonixCommon.AppSettings.GetInstance()(SyvonixCommon.AppSettings.eKey.CHART_ENGINE) = CStr(eChartEngine.Nevron)
        TestDatabase.InRequest("admin", Sub()
                                            Dim page As New BrisaTec.ChartAsynch()
                                            ' AutoEventWireup is switched off by reflection before
                                            ' the page runs through IHttpHandler.ProcessRequest.
                                            GetType(Web.UI.Control).GetProperty("AutoEventWireup", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(page, False)
                                            CType(page, Web.IHttpHandler).ProcessRequest(Web.HttpContext.Current)
                                            ' After the request, the ChartTemplate held in
                                            ' WebCache is of type Pie.
                                            Assert.Equal(eChartType.Pie, CType(SyvonixCommon.WebCache.GetValue("ChartTemplate"), IChartTemplate).Definition.ChartType)
                                        End Sub, "Action=10&t=3&s=0&stck=0&stckSt=0&is3d=0")
    End Sub

    Private Shared Function FindExample() As String
        Return Path.Combine(TestDatabase.Root, "002_BrisaTec", "src", "Pages", "Analyse", "BuildChart", "ChartExample.xml")
    End Function

End Class
