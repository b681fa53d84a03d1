Namespace SyvonixUsers

    ''' <summary>The items of one category of a right; an item not recorded is hidden with no access.</summary>
    Public Class RightItemCollection

        Private ReadOnly _items As New Dictionary(Of String, RightItem)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal name As String) As RightItem
            Get
                Dim found As RightItem = Nothing
                If _items.TryGetValue(name, found) Then Return found
                Return New RightItem()
            End Get
        End Property

        Friend Sub Add(ByVal name As String, ByVal rightItem As RightItem)
            _items(name) = rightItem
        End Sub

    End Class

End Namespace
