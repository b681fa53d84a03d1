Namespace SyvonixStyleSheet

    ''' <summary>
    ''' The interface offers enumeration only, so callers read styles with For Each or LINQ.
    ''' </summary>
    Public Interface ITabStyleCollection
        Inherits IEnumerable(Of ITabStyle)
    End Interface

End Namespace
