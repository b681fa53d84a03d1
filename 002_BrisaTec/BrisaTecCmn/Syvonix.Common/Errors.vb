Namespace Syvonix.Common

    Public Class Errors
        ''' <summary>Why the session service refused a user.</summary>
        Public Enum eErrorCode
            None = 0
            Role_UnknownUser = 1
            Role_BadPassword = 2
            Role_UserLocked = 3
        End Enum
    End Class

End Namespace
