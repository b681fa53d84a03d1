Namespace SyvonixCommon

    ''' <summary>
    ''' Windows LCIDs, except pteNone (0) and pteAll (-1).
    ''' </summary>
    Public Enum eLanguageId
        pteNone = 0
        pteAll = -1
        fra_fr = 1036
        eng_uk = 2057
    End Enum

End Namespace
