Namespace SyvonixUsers

    ''' <summary>One item of a right profile: whether it is shown and its access level.</summary>
    Public Class RightItem
        Public Property Visible As Boolean
        Public Property Level As Right.eLevel
        Public Property MaxUnits As Integer
    End Class

End Namespace
