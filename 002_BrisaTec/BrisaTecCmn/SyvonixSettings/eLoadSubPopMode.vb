Namespace SyvonixSettings

    ''' <summary>How a user defines a sub-population by default.</summary>
    Public Enum eLoadSubPopMode
        GUI = 0
        Script = 1
    End Enum

End Namespace
