Namespace SyvonixExchange

    ''' <summary>
    ''' Stored by number per component; eLoadingMode_Load and eLoadingMode_NotLoad alias Shared and
    ''' Disabled.
    ''' </summary>
    Public Enum eComponentLoadingMode
        [Shared] = 0
        Specific = 1
        Disabled = 2
        eLoadingMode_Load = [Shared]
        eLoadingMode_NotLoad = Disabled
        eLoadingMode_Obsolete = 3
        eGraphicFile = 4
        eFtp = 5
    End Enum

End Namespace
