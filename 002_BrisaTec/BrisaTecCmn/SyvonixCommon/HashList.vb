Namespace SyvonixCommon

    ''' <summary>Named parameters of a remote command.</summary>
    Public Class HashList
        Inherits Dictionary(Of String, Object)

        ''' <summary>The value at index, in the order of adding.</summary>
        Public Function V(ByVal index As Integer) As Object
            Return Values.ElementAt(index)
        End Function

        Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                Return V(index)
            End Get
        End Property

        Public Function GetKey(ByVal index As Integer) As String
            Return Keys.ElementAt(index)
        End Function
    End Class

End Namespace
