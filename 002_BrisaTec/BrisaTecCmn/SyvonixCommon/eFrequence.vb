Namespace SyvonixCommon

    ''' <summary>Numbered as SyvonixProcess.eTaskFrequence: Undefined is "not planned".</summary>
    Public Enum eFrequence
        Undefined = 0
    End Enum

End Namespace
