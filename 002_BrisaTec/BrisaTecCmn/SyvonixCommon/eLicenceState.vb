Namespace SyvonixCommon

    Public Enum eLicenceState
        eNotValid = 0
        eDemo = 1
        eValid = 2
        ''' <summary>
        ''' An alias of eValid; both equal 2.
        ''' </summary>
        eValide = eValid
    End Enum

End Namespace
