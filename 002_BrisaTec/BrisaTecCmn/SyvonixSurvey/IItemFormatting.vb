Namespace SyvonixSurvey

    ''' <summary>
    ''' Text style flags plus fore and back colours written as hex strings, the same members
    ''' ResponseFormatting carries.
    ''' </summary>
    Public Interface IItemFormatting
        Property isBold As Boolean
        Property isItalic As Boolean
        Property isUnderline As Boolean
        Property HexaForeColor As String
        Property HexaBackColor As String
    End Interface

End Namespace
