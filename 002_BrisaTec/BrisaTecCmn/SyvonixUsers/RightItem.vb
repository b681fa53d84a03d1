Namespace SyvonixUsers

    ''' <summary>One item of a right profile: whether it is shown and its access level.</summary>
    Public Class RightItem
        Public Property Visible As Boolean
        Public Property Level As Right.eLevel
        Public Property MaxUnits As Integer
        Friend Collection As RightItemCollection

        ''' <summary>A sub-item (the definition's nested items are kept with the category's).</summary>
        Default Public ReadOnly Property Item(ByVal name As String) As RightItem
            Get
                Return If(Collection, New RightItemCollection())(name)
            End Get
        End Property
    End Class

End Namespace
