' Stands in for the analysis engine's COM control (BRISATECCTRLLib.Analyse), which cannot be had here:
' it only names the survey it was opened on.
Namespace BRISATECCTRLLib

    Public Class Analyse
        Public Property SurveyId As Integer

        ''' <summary>The question classes of the survey: the stand-in's surveys have none.</summary>
        Public Sub GetQuestionClassList(ByRef count As Object, ByRef ids As Object, ByRef labels As Object)
            count = 0
            ids = New Object() {}
            labels = New Object() {}
        End Sub
    End Class

End Namespace
