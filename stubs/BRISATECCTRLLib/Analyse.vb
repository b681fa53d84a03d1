' Stands in for the analysis engine's COM control (BRISATECCTRLLib.Analyse), which cannot be had here:
' it only names the survey it was opened on.
Namespace BRISATECCTRLLib

    Public Class Analyse
        Public Property SurveyId As Integer
    End Class

End Namespace
