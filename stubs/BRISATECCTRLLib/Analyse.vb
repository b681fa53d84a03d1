' Stands in for the analysis engine's COM control (BRISATECCTRLLib.Analyse), which cannot be had here:
' it names the survey it was opened on and reads its question classes from the survey data file.
Namespace BRISATECCTRLLib

    Public Class Analyse
        Public Property SurveyId As Integer

        ''' <summary>The question classes of the survey (CLASS records of its data file): their count, ids and labels.</summary>
        Public Sub GetQuestionClassList(ByRef count As Object, ByRef ids As Object, ByRef labels As Object)
            Dim classes As List(Of SyvonixSurvey.Data.DataItem) = SyvonixScripting.ScriptCompilerFactory.SurveyData(SurveyId).Classes
            count = classes.Count
            ids = classes.Select(Function(c) CObj(c.Id)).ToArray()
            labels = classes.Select(Function(c) CObj(c.Name)).ToArray()
        End Sub
    End Class

End Namespace
