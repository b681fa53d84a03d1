Namespace SyvonixCommon

    Public Class Constants

        ''' <summary>State of an update of the installation: stopped, running, to finish.</summary>
        Public Enum eUpdateState
            ARRETE = 0
            ENCOURS = 1
            ATERMINER = 2
        End Enum

    End Class

End Namespace
