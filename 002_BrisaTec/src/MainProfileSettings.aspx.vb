' Prepares the profile settings dialog from the merge options cached under "MergeOptions", which
' are turned into XML and rebuilt through the factory. Their values are then exposed as protected
' fields and per-tab style arrays. Header, footer and top-left texts pass through JavaScriptEncode
' first. A non-empty "ex" parameter switches to export mode: only the export tab may show, and
' with a "pId" parameter the export options are replaced by a portfolio's export options. Rights
' on the "Settings" analysis items decide which of the eight tabs appear and which one opens
' first.
Imports System.Xml

Public Class MainProfileSettings
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    ''' <summary>
    ''' Holds the factory's result built from the cached options' XML, not the cached reference
    ''' itself; in export mode its Export is the part that gets overridden.
    ''' </summary>
    <CLSCompliant(False)> Protected m_MyProfileSettings As Analysis.XTab.IMergeOptions = Nothing
    ''' <summary>
    ''' Inverse of Breaks.BreakAccordingToPageLayout, kept as the lowercase text "true" or "false".
    ''' </summary>
    Protected m_isNotBreakAccordingLayout As String
    Protected m_MyTranslation As SyvonixCommon.Translation = AppContext.GetTranslation
    ''' <summary>
    ''' These three arrays have eight slots, indexes 0 to 7, one per tab in the order of the rights
    ''' list in Page_Load, and must stay as long as that list.
    ''' </summary>
    Protected m_arrTabStyle(7) As String
    Protected m_arrTabClass(7) As String
    Protected m_arrIFrameStyle(7) As String
    ''' <summary>
    ''' Index of the first visible tab; it stays 0 when no tab is visible.
    ''' </summary>
    Protected m_nCurrentTab As Integer = 0

    Protected m_strHeaderLeft As String = String.Empty
    Protected m_strHeaderCenter As String = String.Empty
    Protected m_strHeaderRight As String = String.Empty

    Protected m_strFooterLeft As String = String.Empty
    Protected m_strFooterCenter As String = String.Empty
    Protected m_strFooterRight As String = String.Empty

    Protected m_strTopLeft As String = String.Empty
    ''' <summary>
    ''' Becomes "true" only when both "ex" and a non-empty "pId" are present.
    ''' </summary>
    Protected m_strIsPortfolioSettings As String = "false"
    Protected m_nPortfolioId As Integer = 0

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

    Protected WithEvents VBaselineSettings As VBaseline
    Protected AppHelper As SyvonixCommon.WebAppHelper = SyvonixCommon.WebAppHelper.GetInstance()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        VBaselineSettings.Title = m_MyTranslation.Item("frmProfileSettings")
        VBaselineSettings.Description = m_MyTranslation.Item("lblProfileSettingsDescription")
        VBaselineSettings.IconSrc = "../../../Styles/Images/Icon32x/Settings.png"

        ' Retrieve the merge options from the cache
        Dim MyMergeOptions As Analysis.XTab.IMergeOptions = CType(WebCache.GetValue("MergeOptions"), Analysis.XTab.IMergeOptions)
        Dim MergeOptionsDoc As New XmlDocument()
        ' The cached entry must exist, since ToXml is called on it with no null check.
        MergeOptionsDoc.LoadXml(MyMergeOptions.ToXml)

        m_MyProfileSettings = Analysis.XTab.MergeOptionsFactory.GetMergeOptions(MergeOptionsDoc.DocumentElement)

        If Not m_MyProfileSettings.Breaks.BreakAccordingToPageLayout Then
            m_isNotBreakAccordingLayout = "true"
        Else
            m_isNotBreakAccordingLayout = "false"
        End If

        ' Header & Footer
        m_strHeaderLeft = JavaScriptEncode(m_MyProfileSettings.Headers.Headers.Left)
        m_strHeaderCenter = JavaScriptEncode(m_MyProfileSettings.Headers.Headers.Center)
        m_strHeaderRight = JavaScriptEncode(m_MyProfileSettings.Headers.Headers.Right)

        m_strFooterLeft = JavaScriptEncode(m_MyProfileSettings.Headers.Footers.Left)
        m_strFooterCenter = JavaScriptEncode(m_MyProfileSettings.Headers.Footers.Center)
        m_strFooterRight = JavaScriptEncode(m_MyProfileSettings.Headers.Footers.Right)

        m_strTopLeft = JavaScriptEncode(m_MyProfileSettings.Headers.TopLeft)

        ' Portfolio settings
        Dim isExportSettings As Boolean = False
        ' A missing parameter compares equal to String.Empty in Visual Basic, so only a non-empty
        ' "ex" switches to export mode.
        If Request.Params("ex") <> String.Empty Then
            isExportSettings = True

            If Request.Params("pId") <> String.Empty Then
                ' CInt throws on a non-numeric pId; a value of 0 uses the cached or default
                ' portfolio settings instead of a stored portfolio.
                m_nPortfolioId = CInt(Request.Params("pId"))
                m_strIsPortfolioSettings = "true"

                ' Retrieve the merge options from the cache or collection
                Dim MyPortfolioSettings As Analysis.UserData.IPortfolioSettings = Nothing
                If m_nPortfolioId <> 0 Then
                    Dim MyPortfolio As Analysis.UserData.IPortfolio = Analysis.UserData.PortfolioFactory.GetPortfolio(m_nPortfolioId)
                    MyPortfolioSettings = MyPortfolio.Settings
                Else
                    ' Falls back to the factory's settings when nothing is cached under
                    ' "PortfolioMergeOptions".
                    MyPortfolioSettings = SyvonixCommon.WebCache.GetValue("PortfolioMergeOptions")
                    If IsNothing(MyPortfolioSettings) Then
                        MyPortfolioSettings = Analysis.UserData.PortfolioFactory.GetPortfolioSettings
                    End If
                End If

                ' Override export profile settings with portfolio settings
                m_MyProfileSettings.Export = MyPortfolioSettings.ExportOptions
            End If
        End If

        ' Deny access to some items of the profile settings
        With AppContext.GetRight.Analyse("Settings")
            ' Index i here matches index i in the three style arrays, which is why the loop runs
            ' from 0 to 7.
            Dim MyRes() As String = New String() {"SettingsTotal", "SettingsSorting", "SettingsBreaks", "SettingsNumberFormat", "SettingsSize", "SettingsHeaderFooter", "SettingsExport", "SettingsChart"}
            Dim bFirst As Boolean = False

            For i As Integer = 0 To 7
                Dim bVisible As Boolean = .Item(MyRes(i)).Visible

                ' In export mode every tab but the export one is hidden, whatever the rights say;
                ' with all rights visible only index 6 survives, becomes the open tab and sets
                ' m_nCurrentTab to 6.
                If isExportSettings And MyRes(i) <> "SettingsExport" Then ' Portfolio settings
                    bVisible = False
                End If

                If Not (bVisible) Then
                    ' A hidden tab gets no class, so its m_arrTabClass slot stays Nothing.
                    m_arrTabStyle(i) = "display:none"
                    m_arrIFrameStyle(i) = "display:none"
                Else
                    ' The first visible tab is drawn open with its frame shown; later visible tabs
                    ' are drawn closed with their frames hidden.
                    If Not bFirst Then
                        m_arrTabClass(i) = "TabOutTop"
                        m_arrIFrameStyle(i) = String.Empty
                        m_nCurrentTab = i
                        bFirst = True
                    Else
                        m_arrTabClass(i) = "TabIn"
                        m_arrIFrameStyle(i) = "display:none"
                    End If
                    m_arrTabStyle(i) = String.Empty
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Encode string for a JavaScript function
    ''' </summary>
    Protected Function JavaScriptEncode(ByVal Text As String) As String
        Return csFormatting.JavaScriptEncode(Text)
    End Function
End Class
