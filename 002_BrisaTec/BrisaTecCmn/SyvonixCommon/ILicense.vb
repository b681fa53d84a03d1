Namespace SyvonixCommon

    Public Interface ILicense
        Function GetState() As eLicenceState
        ''' <summary>How many users the licence allows.</summary>
        ReadOnly Property MaxUsers As Integer
    End Interface

End Namespace
