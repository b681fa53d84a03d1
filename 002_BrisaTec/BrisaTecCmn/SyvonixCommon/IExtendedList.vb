Namespace SyvonixCommon

    Public Interface IExtendedListItem
        ReadOnly Property UniqueIdentifier As String
    End Interface

    ''' <summary>A list whose items are found, inserted and replaced by their UniqueIdentifier.</summary>
    Public Interface IExtendedList(Of TItem, TCollection)
        Function GetFromUniqueIdentifier(ByVal key As String) As TItem
        Sub Insert(ByVal before As TItem, ByVal item As TItem)
        Sub Update(ByVal item As TItem)
    End Interface

    Public Interface IObjectCollectionTransformer(Of TItem, TCollection)
        Function GetXml(ByVal collection As TCollection) As String
    End Interface

End Namespace
