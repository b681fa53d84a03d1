Namespace SyvonixSurvey

    ''' <summary>A survey (the least the administration pages need; the survey issue owns this type).</summary>
    Public Interface ISurvey
        ReadOnly Property Id As Integer
        Property Name As String
    End Interface

End Namespace
