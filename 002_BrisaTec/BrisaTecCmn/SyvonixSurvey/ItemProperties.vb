Namespace SyvonixSurvey

    ''' <summary>The level, sub-population, weighting and universe of an item; key "level;subpop;weighting;universe".</summary>
    <Serializable> Public Class ItemProperties
        ''' <summary>
        ''' All four ids default to -10, so ToKey on a new instance gives "-10;-10;-10;-10".
        ''' </summary>
        Public Property LevelId As Integer = -10
        Public Property SubPopulationId As Integer = -10
        Public Property WeightingId As Integer = -10
        Public Property UniverseId As Integer = -10

        Public Function Clone() As ItemProperties
            Return DirectCast(MemberwiseClone(), ItemProperties)
        End Function

        Public Function ToKey() As String
            ' The order level, sub-population, weighting, universe must match the indexes FromKey
            ' reads.
            Return String.Join(";", LevelId, SubPopulationId, WeightingId, UniverseId)
        End Function
    End Class

    Public Class ItemPropertiesFactory
        Public Shared Function FromKey(ByVal key As String) As ItemProperties
            ' Each part goes through CInt, so a non-numeric part throws, and fewer than four parts
            ' fails at the index; "2;-10;5;-10" gives level 2 and weighting 5.
            Dim ids As Integer() = key.Split(";"c).Select(Function(s) CInt(s)).ToArray()
            Return New ItemProperties With {.LevelId = ids(0), .SubPopulationId = ids(1), .WeightingId = ids(2), .UniverseId = ids(3)}
        End Function
    End Class

End Namespace
