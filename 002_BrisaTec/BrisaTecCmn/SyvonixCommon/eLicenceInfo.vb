Namespace SyvonixCommon

    Public Enum eLicenceInfo
        eCanBuildWithDundas
        ''' <summary>
        ''' An alias: same value as eCanBuildWithDundas.
        ''' </summary>
        DundasActivation = eCanBuildWithDundas
    End Enum

End Namespace
