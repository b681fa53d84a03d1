Namespace SyvonixCommon

    Public Class ChartEnumeration
        ''' <summary>
        ''' The explicit numbers fix each kind's integer value, whatever order the members take.
        ''' </summary>
        Public Enum eChartTypeAdvanced
            Column = 0
            bar = 1
            line = 2
            pie = 3
        End Enum
    End Class

End Namespace
