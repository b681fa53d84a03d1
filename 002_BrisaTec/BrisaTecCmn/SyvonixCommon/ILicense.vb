Namespace SyvonixCommon

    Public Interface ILicense
        Function GetState() As eLicenceState
        ReadOnly Property MaxSurveys As Integer
    End Interface

End Namespace
