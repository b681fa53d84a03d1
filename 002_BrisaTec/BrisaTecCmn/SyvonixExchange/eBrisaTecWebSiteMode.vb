Namespace SyvonixExchange

    ''' <summary>
    ''' Stored by number in AV_Servers, so values must keep their numbers.
    ''' </summary>
    Public Enum eBrisaTecWebSiteMode
        NotActive = 0
        Active = 1
    End Enum

End Namespace
