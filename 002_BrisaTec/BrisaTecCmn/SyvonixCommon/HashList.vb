Namespace SyvonixCommon

    ''' <summary>Named parameters of a remote command.</summary>
    Public Class HashList
        Inherits Dictionary(Of String, Object)
    End Class

End Namespace
