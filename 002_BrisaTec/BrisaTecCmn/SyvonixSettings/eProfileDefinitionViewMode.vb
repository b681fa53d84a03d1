Namespace SyvonixSettings

    ''' <summary>How the profile definition is shown.</summary>
    Public Enum eProfileDefinitionViewMode
        FullScreen = 0
        MergingEachRowAndColumn = 1
    End Enum

End Namespace
