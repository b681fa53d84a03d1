Imports SyvonixUsers

Namespace SyvonixStyleSheet

    Public Interface ITabStyle
        ReadOnly Property Id As Integer
        ReadOnly Property Name As String
    End Interface

    Public Interface ITabStyleCollection
        Inherits IEnumerable(Of ITabStyle)
    End Interface

    ''' <summary>Table styles; none are stored by this library.</summary>
    Public Class TabStyleFactory
        Private Class TabStyleCollection
            Inherits List(Of ITabStyle)
            Implements ITabStyleCollection
        End Class

        Public Shared Function GetCollection(ByVal user As User) As ITabStyleCollection
            Return New TabStyleCollection()
        End Function

        Public Shared Function GetCollection(ByVal group As Group) As ITabStyleCollection
            Return New TabStyleCollection()
        End Function
    End Class

End Namespace
