Imports System.Runtime.Serialization.Formatters.Binary
Imports SyvonixCommon
Imports Analysis.XTab

Namespace Analysis.UserData

    ''' <summary>The results of a portfolio item, valid until ExpirationDate (OLE date) while the item is unchanged (HashCode).</summary>
    Public Interface ICachePortfolioItem
        Property Id As Integer
        Property Name As String
        Property Results As IXTabResults
        Property ExpirationDate As Double
        Property HashCode As String
        ReadOnly Property IsExpire As Boolean
    End Interface

    ''' <summary>The cached results of the portfolio items of a session, kept on disk in its temporary folder.</summary>
    Public Interface ICachePortfolio
        Property IsRemovable As Boolean
        Default Property Item(ByVal index As Integer) As ICachePortfolioItem
        Function IndexOf(ByVal portfolioItemId As Integer) As Integer
        Sub Add(ByVal item As ICachePortfolioItem)
    End Interface

    <Serializable> Public Class CachePortfolioItem
        Implements ICachePortfolioItem
        Private ReadOnly _portfolioId As Integer
        Public Property Id As Integer Implements ICachePortfolioItem.Id
        Public Property Name As String = "" Implements ICachePortfolioItem.Name
        Public Property Results As IXTabResults Implements ICachePortfolioItem.Results
        Public Property ExpirationDate As Double Implements ICachePortfolioItem.ExpirationDate
        Public Property HashCode As String = "" Implements ICachePortfolioItem.HashCode

        Public Sub New(ByVal portfolioId As Integer)
            _portfolioId = portfolioId
        End Sub

        Public ReadOnly Property IsExpire As Boolean Implements ICachePortfolioItem.IsExpire
            Get
                Return Date.Now.ToOADate() > ExpirationDate OrElse HashCode <> GetHashCode(_portfolioId, Id)
            End Get
        End Property

        ''' <summary>A digest of the saved item (name, loading options, definition): it changes when the item is saved again.</summary>
        Public Overloads Shared Function GetHashCode(ByVal portfolioId As Integer, ByVal portfolioItemId As Integer) As String
            Dim item As IPortfolioItem = PortfolioFactory.GetPortfolioItem(portfolioItemId)
            If item Is Nothing Then Return ""
            Dim key As String = portfolioId & "|" & item.Name & "|" & item.LoadingOptions.ToXml() & "|" & PortfolioFactory.ToText(item.Definition)
            Return Convert.ToBase64String(Security.Cryptography.MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(key)))
        End Function
    End Class

    <Serializable> Public Class CachePortfolio
        Implements ICachePortfolio
        Private ReadOnly _items As New List(Of ICachePortfolioItem)
        Public ReadOnly PortfolioId As Integer
        Public Property IsRemovable As Boolean = True Implements ICachePortfolio.IsRemovable

        Public Sub New(ByVal portfolioId As Integer)
            Me.PortfolioId = portfolioId
        End Sub

        Default Public Property Item(ByVal index As Integer) As ICachePortfolioItem Implements ICachePortfolio.Item
            Get
                Return _items(index)
            End Get
            Set(ByVal value As ICachePortfolioItem)
                _items(index) = value
            End Set
        End Property

        Public Function IndexOf(ByVal portfolioItemId As Integer) As Integer Implements ICachePortfolio.IndexOf
            Return _items.FindIndex(Function(i) i.Id = portfolioItemId)
        End Function

        Public Sub Add(ByVal item As ICachePortfolioItem) Implements ICachePortfolio.Add
            _items.Add(item)
        End Sub

        Private Shared Function FilePath() As String
            Return AppContext.GetTempDirectory() & "Portfolio.cache"
        End Function

        ''' <summary>The cache of the session, Nothing when there is none or it cannot be read.</summary>
        Public Shared Function LoadFromDisk() As ICachePortfolio
            Try
                Using s As New FileStream(FilePath(), FileMode.Open)
                    Return CType(New BinaryFormatter().Deserialize(s), ICachePortfolio)
                End Using
            Catch
                Return Nothing
            End Try
        End Function

        Public Shared Sub SaveToDisk(ByVal cache As ICachePortfolio)
            Using s As New FileStream(FilePath(), FileMode.Create)
                Call New BinaryFormatter().Serialize(s, cache)
            End Using
        End Sub
    End Class

End Namespace
