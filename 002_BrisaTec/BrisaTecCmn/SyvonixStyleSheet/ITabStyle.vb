Namespace SyvonixStyleSheet

    ''' <summary>A table style: CSS text shared at a save level (ApplyTo 1 user, 2 group, 3 company, 4 everybody).</summary>
    Public Interface ITabStyle
        ReadOnly Property Id As Integer
        Property Name As String
        Property Definition As String
        Property ApplyTo As Integer
        ReadOnly Property CreatedBy As Integer
        ReadOnly Property LastException As Exception
        Function Save() As Boolean
        Function Delete() As Boolean
    End Interface

End Namespace
