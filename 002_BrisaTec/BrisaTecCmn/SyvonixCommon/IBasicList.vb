Namespace SyvonixCommon

    ''' <summary>A read-only list of library objects, by index (from 0) or enumerated.</summary>
    Public Interface IBasicList(Of T)
        Inherits IEnumerable(Of T)
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal index As Integer) As T
    End Interface

    ''' <summary>The list behind IBasicList and the library's typed collections.</summary>
    <Serializable> Public Class BasicList(Of T)
        Inherits List(Of T)
        Implements IBasicList(Of T)

        Public Sub New()
        End Sub

        Public Sub New(ByVal items As IEnumerable(Of T))
            MyBase.New(items)
        End Sub

        Private ReadOnly Property CountOf As Integer Implements IBasicList(Of T).Count
            Get
                Return Count
            End Get
        End Property

        Private ReadOnly Property ItemAt(ByVal index As Integer) As T Implements IBasicList(Of T).Item
            Get
                Return Me(index)
            End Get
        End Property
    End Class

End Namespace
