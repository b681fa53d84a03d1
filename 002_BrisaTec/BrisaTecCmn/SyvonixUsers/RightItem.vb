Namespace SyvonixUsers

    ''' <summary>One item of a right profile: whether it is shown, its access level, how many objects it allows; its sub-items by name.</summary>
    Public Class RightItem
        Inherits RightItemCollection
        Public Property Visible As Boolean
        Public Property Level As Right.eLevel
        Public Property MaxUnits As Integer
    End Class

End Namespace
