Namespace SyvonixExchange

    Public Enum eComponentLoadingMode
        [Shared] = 0
        Specific = 1
        Disabled = 2
    End Enum

End Namespace
