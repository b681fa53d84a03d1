Imports System.IO

Partial Public Class ExportResult
    Inherits System.Web.UI.Page

    Private m_nPortfolioId As Integer = 0
    Private m_arrPortfolioContentIds As String()
    Private m_strInputKey As String = String.Empty
    Private m_nPageIndex As Integer = 0
    ''' <summary>
    ''' The cache key built in Initialize identifies one export inside the session cache for the
    ''' current input key.
    ''' </summary>
    Private m_strCacheKey As String = String.Empty
    Private m_MyExportOptions As Analysis.XTab.IMergeOptionsExport = Nothing
    Private m_MyResultController As Analysis.XTab.IXTabResultController = Nothing
    ''' <summary>
    ''' This stays empty unless a portfolio is exported, in which case it holds the portfolio name
    ''' passed to Export.
    ''' </summary>
    Private m_strOutputFileName As String = String.Empty

    ''' <summary>
    ''' This session slot holds a Hashtable of export URLs. Its INPUT_KEY entry records which input
    ''' key those URLs belong to.
    ''' </summary>
    Const SESSION_EXPORT_KEY As String = "_export_cache_"
    Const INPUT_KEY As String = "iKey"
    Private m_isTabsML As Boolean = False


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' "format=tabsML" takes a separate path that skips Initialize, InitController and the
        ' session cache.
        m_isTabsML = Request.Params("format") = "tabsML"

        If m_isTabsML Then
            DoExportTabsML()
        Else
            ' The order matters. Initialize may redirect to a cached export and end the response
            ' before any controller is built. InitController also needs the input key and content
            ' ids that Initialize reads.
            Initialize()
            InitController()
            DoExport()
        End If
    End Sub

    Private Sub Initialize()
        m_nPortfolioId = SyvonixCommon.AppContext.GetPortfolioId()
        ' A "portfolioId" parameter overrides the portfolio from the app context. A value of 0
        ' means export from the cached "MergeOptions" and the input key instead.
        If Request.Params("portfolioId") <> String.Empty Then
            m_nPortfolioId = CInt(Request.Params("portfolioId"))
        End If

        m_nPageIndex = CInt(Request.Params("pgIx"))
        m_strInputKey = Request.Params(INPUT_KEY)
        If Request.Params("pCIds") <> String.Empty Then
            ' "pCIds" is a semicolon list. For example, "4;7" gives {"4","7"}, which
            ' InitController converts with CInt.
            m_arrPortfolioContentIds = Request.Params("pCIds").Split(";"c)
        End If

        If m_nPortfolioId = 0 Then
            Dim mergeOptions As Analysis.XTab.IMergeOptions = CType(SyvonixCommon.WebCache.GetValue("MergeOptions"), Analysis.XTab.IMergeOptions)
            m_MyExportOptions = mergeOptions.Export
        Else
            Dim portfolio As Analysis.UserData.IPortfolio = Analysis.UserData.PortfolioFactory.GetPortfolio(m_nPortfolioId)
            m_MyExportOptions = portfolio.Settings.ExportOptions
            ' Cached "PortfolioMergeOptions", when present, take precedence over the portfolio's
            ' stored export options.
            Dim portfolioSettings As Analysis.UserData.IPortfolioSettings = CType(SyvonixCommon.WebCache.GetValue("PortfolioMergeOptions"), Analysis.UserData.IPortfolioSettings)
            If Not IsNothing(portfolioSettings) Then
                m_MyExportOptions = portfolioSettings.ExportOptions
            End If
            m_strOutputFileName = portfolio.Name
        End If

        ' The raw "pCIds" text is part of the key, so "4;7" and "7;4" produce different cache
        ' entries.
        m_strCacheKey = GetCacheKey(Request.Params("pCIds"), m_nPageIndex, m_MyExportOptions)
        Dim strRedirectUrl As String = GetFromCache(m_strInputKey, m_strCacheKey)
        ' On a cache hit, Response.End stops the request here, so InitController and DoExport do
        ' not run.
        If strRedirectUrl <> String.Empty Then
            'Export File already exists.
            Response.Redirect(strRedirectUrl)
            Response.End()
        End If

    End Sub

    Private Sub InitController()
        If m_isTabsML = False Then
            If (m_nPortfolioId = 0) Then
                m_MyResultController = New Analysis.XTab.XTabResultController(SelProfileResultIndex.GetResults(m_strInputKey))
            Else
                'Construct a collection
                Dim colResults As Analysis.XTab.IXTabResultsCollection = Analysis.XTab.XTabFactory.GetResultsCollection()
                Dim portfoliocontroller As New csPortfolioController(m_nPortfolioId)
                ' With a non-zero portfolio, "pCIds" must have been supplied, because
                ' m_arrPortfolioContentIds is otherwise Nothing. Results are collected in the
                ' listed order.
                For i As Integer = 0 To m_arrPortfolioContentIds.Length - 1
                    Dim [result] As Analysis.XTab.IXTabResults = portfoliocontroller.GetResults(CInt(m_arrPortfolioContentIds(i)))
                    colResults.Add([result])
                Next
                'Initialize the controller
                m_MyResultController = New Analysis.XTab.XTabResultController(colResults)
            End If
        End If
    End Sub

    Private Sub DoExport()
        Dim strFileLocation As String = String.Empty
        ' The overload without the input key is used when there is no portfolio or no key.
        ' Otherwise the key is passed along.
        If m_nPortfolioId = 0 Or m_strInputKey = String.Empty Then
            strFileLocation = m_MyResultController.[Export](m_nPageIndex, m_MyExportOptions, m_strOutputFileName)
        Else
            strFileLocation = m_MyResultController.[Export](m_strInputKey, m_nPageIndex, m_MyExportOptions, m_strOutputFileName)
        End If
        If strFileLocation <> String.Empty Then
            strFileLocation = String.Format("../../../{0}", SyvonixCommon.AppContext.GetPathAsUrl(strFileLocation))
            'Cache
            SetToCache(m_strInputKey, m_strCacheKey, strFileLocation)
            Response.Redirect(strFileLocation)
            Response.[End]()
        Else
            ' An empty location means the export failed. The controller's recorded exception is
            ' rethrown when it has one.
            If Not IsNothing(m_MyResultController.LastException) Then
                Throw m_MyResultController.LastException
            Else
                Throw New System.Exception("Unknown error")
            End If
        End If
    End Sub

    Private Sub DoExportTabsML()
        m_nPortfolioId = CInt(Request.Params("portfolioId"))
        Dim portfolio As Analysis.UserData.IPortfolio = Analysis.UserData.PortfolioFactory.GetPortfolio(m_nPortfolioId)

        Dim strDir As String = SyvonixCommon.AppContext.GetTempDirectory
        Dim strTitle As String = String.Concat("TabsML_", portfolio.Name)
        Dim i As Integer = 1
        ' The title gets "_1", "_2", and so on while a file with that name exists in the temp
        ' directory.
        While File.Exists(strDir & strTitle)
            strTitle = String.Concat("TabsML_", portfolio.Name, "_", CStr(i))
            i += 1
        End While

        Dim strFileLocation As String = strDir & strTitle
        ' False means the XML file is overwritten rather than appended. The XML is then zipped to
        ' the same base name, and the client is redirected to the .zip URL.
        Dim sW As New System.IO.StreamWriter(strFileLocation & ".xml", False, System.Text.Encoding.UTF8)
        sW.Write(portfolio.ToTabsMLString())
        sW.Close()

        Dim zip As New SyvonixCommon.Zipper(strFileLocation & ".zip", strFileLocation & ".xml")
        zip.Zip()
        strFileLocation = "../../../" & SyvonixCommon.AppContext.GetPathAsUrl(strFileLocation & ".zip")
        Response.Redirect(strFileLocation)
        Response.[End]()
    End Sub

    Private Function GetFromCache(ByVal InputKey As String, ByVal CacheKey As String) As String
        If IsNothing(Session(SESSION_EXPORT_KEY)) Then Return String.Empty

        Dim Cache As Hashtable = CType(Session(SESSION_EXPORT_KEY), Hashtable)
        ' An entry made under a different input key discards the whole session cache, so URLs from
        ' an earlier input are never returned.
        If CStr(Cache(INPUT_KEY)) <> InputKey Then
            'Input have changed.
            'Remove the cache
            Session.Remove(SESSION_EXPORT_KEY)
            Return String.Empty
        End If

        If Not Cache.ContainsKey(CacheKey) Then Return String.Empty

        Return CType(Cache(CacheKey), String)
    End Function

    Private Sub SetToCache(ByVal InputKey As String, ByVal CacheKey As String, ByVal ExportFilePath As String)
        Dim Cache As New Hashtable
        ' The existing table is reused unless its input key differs, in which case it is cleared
        ' and re-tagged. The path is then added or overwritten, and the table is re-stored in the
        ' session.
        If Not IsNothing(Session(SESSION_EXPORT_KEY)) Then Cache = CType(Session(SESSION_EXPORT_KEY), Hashtable)
        If Cache.ContainsKey(INPUT_KEY) Then
            If CStr(Cache(INPUT_KEY)) <> InputKey Then
                Cache.Clear()
                Cache.Add(INPUT_KEY, InputKey)
            End If
        Else
            Cache.Add(INPUT_KEY, InputKey)
        End If
        If Cache.ContainsKey(CacheKey) Then
            Cache(CacheKey) = ExportFilePath
        Else
            Cache.Add(CacheKey, ExportFilePath)
        End If
        Session.Remove(SESSION_EXPORT_KEY)
        Session.Add(SESSION_EXPORT_KEY, Cache)
    End Sub

    Private Function GetCacheKey(ByVal PrefixKey As String, ByVal PageIndex As Integer, ByVal Options As Analysis.XTab.IMergeOptionsExport) As String
        ' For example, PrefixKey "4;7", page 2 and signature S give "4;72S".
        Return String.Format("{0}{1}{2}", PrefixKey, PageIndex, GetSignature(Options))
    End Function

    Private Function GetSignature(ByVal Options As Analysis.XTab.IMergeOptionsExport) As String
        ' The options' XML is passed through the engine configured for SHA256, which ties the
        ' cache key to the export options in use.
        Dim cryptoEngine As New SyvonixSecurity.Cryptography.CryptographyEngine(SyvonixSecurity.Cryptography.CryptographyEngine.AlgorithmType.Sha256)
        Return cryptoEngine.Encrypt(Options.ToXml, "YOUR_SIGNATURE_KEY")
    End Function

End Class
