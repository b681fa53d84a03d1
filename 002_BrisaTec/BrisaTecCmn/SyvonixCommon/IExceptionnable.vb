Namespace SyvonixCommon

    ''' <summary>An object that keeps the exception of its last failed operation.</summary>
    Public Interface IExceptionnable
        ReadOnly Property LastException As Exception
    End Interface

End Namespace
