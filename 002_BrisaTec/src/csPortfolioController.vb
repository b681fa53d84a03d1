Imports Analysis.UserData
Imports Analysis.XTab
Imports SyvonixCommon
Imports SyvonixDAL

''' <summary>
''' Serves the cross-tab results of one portfolio's items from a disk cache. An item is regenerated
''' when it is missing or expired, and a failed generation leaves its cause in LastException.
''' </summary>
<CLSCompliant(False)>
Public Class csPortfolioController
    Implements IExceptionnable

    Private m_nPortfolioId As Integer = 0
    Private m_MyCache As ICachePortfolio = Nothing
    Private m_MyExportOptions As IMergeOptionsExport = Nothing

    'Exception
    Private m_MyLastException As Exception = Nothing

    ''' <summary>
    ''' Constructeur
    ''' </summary>
    ''' <param name="PortfolioId"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal PortfolioId As Integer)
        m_nPortfolioId = PortfolioId
        ' A new empty cache for this portfolio is created only when nothing could be loaded from
        ' disk.
        m_MyCache = CachePortfolio.LoadFromDisk
        If IsNothing(m_MyCache) Then
            m_MyCache = New CachePortfolio(m_nPortfolioId)
        End If
    End Sub

    ''' <summary>
    ''' Retourne les résultats
    ''' Si les résultats ne sont pas disponible dans le cache : on génère
    ''' </summary>
    ''' <param name="PortfolioItemId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetResults(ByVal PortfolioItemId As Integer) As IXTabResults
        Dim CacheItem As ICachePortfolioItem
        ' On récupère le Item dans le cache
        CacheItem = GetCacheItem(PortfolioItemId)
        ' Doit-on le générer ?
        If MustBeGenerated(CacheItem) Then
            ' GeneratePortfolio returns Nothing on failure, so GetResults also returns Nothing,
            ' and LastException then holds the cause.
            CacheItem = GeneratePortfolio(PortfolioItemId)
        End If

        If IsNothing(CacheItem) Then
            Return Nothing
        End If

        ' The item name is copied onto its results on every call, so cached results carry the name
        ' too.
        CacheItem.Results.Name = CacheItem.Name
        Return CacheItem.Results
    End Function

    ''' <summary>
    ''' Retourne le CacheItem correspondant à PortfolioItemId
    ''' </summary>
    ''' <param name="PortfolioItemId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCacheItem(ByVal PortfolioItemId As Integer) As ICachePortfolioItem
        Dim nIdx As Integer = m_MyCache.IndexOf(PortfolioItemId)
        If nIdx = -1 Then
            Return Nothing
        End If
        Return m_MyCache.Item(nIdx)
    End Function

    ''' <summary>
    ''' Retourne si un cacheItem doit être (re)généré ou non.
    ''' </summary>
    ''' <param name="CacheItem"></param>
    ''' <returns>True si le cacheItem doit être (re)généré</returns>
    ''' <remarks></remarks>
    Private Function MustBeGenerated(ByVal CacheItem As ICachePortfolioItem) As Boolean
        ' Y-a-t-il un Item pour l'élément de Portfolio demandé ?
        If IsNothing(CacheItem) Then
            Return True
        End If

        ' An expired item is regenerated and replaces the old entry at the same index.
        If CacheItem.IsExpire Then
            Return True
        End If

        ' Le résultat du Portfolio est valide
        m_MyCache.IsRemovable = False
        CachePortfolio.SaveToDisk(m_MyCache)

        Return False
    End Function

    ''' <summary>
    ''' Génère le PortfolioItem.
    ''' </summary>
    ''' <param name="PortfolioItemId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GeneratePortfolio(ByVal PortfolioItemId As Integer) As ICachePortfolioItem
        ' Le délai d'expiration
        Dim CacheDelay As Integer = CType(AppSettings.GetInstance(AppSettings.eKey.CacheDelay), Integer)
        ' L'élément de portfolio 
        Dim PortfolioItem As IPortfolioItem = PortfolioFactory.GetPortfolioItem(PortfolioItemId)
        ' On génère le portfolio grâce à sa définition
        Dim MyXTab As IXTab = XTabFactory.GetXTab(PortfolioItem.Definition)

        If MyXTab.Execute() Then
            ' On génére le PortfolioItem en mémoire
            Dim CachePortfolioItem As ICachePortfolioItem = New CachePortfolioItem(m_nPortfolioId)

            ' On génère les résultats
            Dim nResult As Integer = 0
            ' Outputs are generated for every result page before caching, so the stored results
            ' already contain them.
            While nResult < MyXTab.Results.Count
                MyXTab.Results(nResult).GenerateOutputs()
                nResult += 1
            End While

            CachePortfolioItem.Id = PortfolioItemId
            CachePortfolioItem.Name = PortfolioItem.Name
            CachePortfolioItem.Results = MyXTab.Results
            ' The expiry is stored as an OLE Automation date. For example, CacheDelay 30 at 10:00
            ' gives 10:30.
            CachePortfolioItem.ExpirationDate = Date.Now.AddMinutes(CacheDelay).ToOADate
            CachePortfolioItem.HashCode = Analysis.UserData.CachePortfolioItem.GetHashCode(m_nPortfolioId, PortfolioItemId)

            ' An existing entry for the same item is replaced, so each item appears only once in
            ' the cache.
            Dim nIdx As Integer = m_MyCache.IndexOf(PortfolioItemId)
            If nIdx <> -1 Then
                m_MyCache.Item(nIdx) = CachePortfolioItem
            Else
                m_MyCache.Add(CachePortfolioItem)
            End If

            m_MyCache.IsRemovable = False
            CachePortfolio.SaveToDisk(m_MyCache)

            Return CachePortfolioItem
        Else
            ' On failure the exception is read from the portfolio item, not from the cross-tab.
            m_MyLastException = PortfolioItem.LastException
            Return Nothing
        End If
    End Function

#Region "IExceptionnable implementation"
    Public ReadOnly Property LastException() As System.Exception Implements SyvonixCommon.IExceptionnable.LastException
        Get
            Return m_MyLastException
        End Get
    End Property
#End Region
End Class
