Namespace SyvonixCommon

    Public Interface ILicense
        Function GetState() As eLicenceState
    End Interface

End Namespace
