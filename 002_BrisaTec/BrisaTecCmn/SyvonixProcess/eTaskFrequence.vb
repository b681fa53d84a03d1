Namespace SyvonixProcess

    ''' <summary>AV_Tasks.EveryType.</summary>
    Public Enum eTaskFrequence
        ''' <summary>
        ''' These numbers are stored in AV_Tasks, so renumbering changes the meaning of stored
        ''' tasks.
        ''' </summary>
        NotPlanned = 0
        EveryMonth = 1
        EveryWeek = 2
        EveryDay = 3
        EveryHour = 4
    End Enum

End Namespace
