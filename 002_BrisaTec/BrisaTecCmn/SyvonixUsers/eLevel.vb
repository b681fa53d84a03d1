Namespace SyvonixUsers

    ''' <summary>Save levels of a right item: the user's own, the group's, the company's.</summary>
    Public Enum eLevel
        USER = 1
        GROUP_ADMIN = 2
        COMPANY_ADMIN = 3
    End Enum

End Namespace
