Imports Analysis.XTab
Imports SyvonixCommon

Namespace Analysis.UserData

    ''' <summary>
    ''' ExpirationDate is an OLE Automation date that IsExpire compares with the current time.
    ''' </summary>
    Public Interface ICachePortfolioItem
        Property Id As Integer
        Property Name As String
        Property Results As IXTabResults
        Property ExpirationDate As Double
        ReadOnly Property IsExpire As Boolean
        Property HashCode As String
    End Interface

    Public Interface ICachePortfolio
        Function IndexOf(ByVal portfolioItemId As Integer) As Integer
        Default Property Item(ByVal index As Integer) As ICachePortfolioItem
        Sub Add(ByVal item As ICachePortfolioItem)
        Property IsRemovable As Boolean
    End Interface

    ''' <summary>The results of a portfolio's items kept for the session (file Portfolio.cache of its temporary folder).</summary>
    <Serializable> Public Class CachePortfolio
        Implements ICachePortfolio
        ''' <summary>
        ''' Items are kept in the order they were added. Item indexes this list, and IndexOf maps an
        ''' item id to its index, or -1 when the id is absent.
        ''' </summary>
        Private ReadOnly _items As New List(Of ICachePortfolioItem)
        Public ReadOnly PortfolioId As Integer
        Public Property IsRemovable As Boolean = True Implements ICachePortfolio.IsRemovable

        Public Sub New(ByVal portfolioId As Integer)
            Me.PortfolioId = portfolioId
        End Sub

        Public Function IndexOf(ByVal portfolioItemId As Integer) As Integer Implements ICachePortfolio.IndexOf
            ' Returns the first item with the id, so a later item with the same id is never found.
            Return _items.FindIndex(Function(i) i.Id = portfolioItemId)
        End Function

        Default Public Property Item(ByVal index As Integer) As ICachePortfolioItem Implements ICachePortfolio.Item
            Get
                Return _items(index)
            End Get
            Set(ByVal value As ICachePortfolioItem)
                _items(index) = value
            End Set
        End Property

        Public Sub Add(ByVal item As ICachePortfolioItem) Implements ICachePortfolio.Add
            _items.Add(item)
        End Sub

        Private Shared Function FilePath() As String
            ' There is one cache file per temporary folder, shared by every portfolio saved from
            ' it.
            Return AppContext.GetTempDirectory() & "Portfolio.cache"
        End Function

        ''' <summary>The cache of the session, Nothing when none was saved.</summary>
        Public Shared Function LoadFromDisk() As ICachePortfolio
            ' Returns Nothing when there is no file; otherwise it returns the cache as it was last
            ' serialised.
            If Not File.Exists(FilePath()) Then Return Nothing
            Return New SerializerBase(Of ICachePortfolio)().Deserialize(FilePath())
        End Function

        Public Shared Sub SaveToDisk(ByVal cache As ICachePortfolio)
            Call New SerializerBase(Of ICachePortfolio)().Serialize(cache, FilePath())
        End Sub
    End Class

    <Serializable> Public Class CachePortfolioItem
        Implements ICachePortfolioItem
        Public ReadOnly PortfolioId As Integer
        Public Property Id As Integer Implements ICachePortfolioItem.Id
        Public Property Name As String = "" Implements ICachePortfolioItem.Name
        Public Property Results As IXTabResults Implements ICachePortfolioItem.Results
        Public Property ExpirationDate As Double Implements ICachePortfolioItem.ExpirationDate
        Public Property HashCode As String Implements ICachePortfolioItem.HashCode

        Public Sub New(ByVal portfolioId As Integer)
            Me.PortfolioId = portfolioId
        End Sub

        Public ReadOnly Property IsExpire As Boolean Implements ICachePortfolioItem.IsExpire
            Get
                ' The default ExpirationDate of 0 lies in the past, so an item whose date is never
                ' set counts as expired.
                Return Date.Now.ToOADate() > ExpirationDate
            End Get
        End Property

        ''' <summary>
        ''' Overloads Object.GetHashCode rather than overriding it. The key is "portfolioId:itemId",
        ''' so portfolio 3 and item 12 give "3:12".
        ''' </summary>
        Public Overloads Shared Function GetHashCode(ByVal portfolioId As Integer, ByVal itemId As Integer) As String
            Return portfolioId & ":" & itemId
        End Function
    End Class

End Namespace
