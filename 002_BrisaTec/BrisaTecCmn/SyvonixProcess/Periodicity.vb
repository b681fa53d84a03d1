Namespace SyvonixProcess

    ''' <summary>When a task runs: on Day of the month, on WeekDay (0 = Sunday), every day, at Hour:Minute;
    ''' every hour means every Hour hours and Minute minutes (one hour when both are 0).</summary>
    Public Class Periodicity
        Public Property Frequence As eTaskFrequence
        Public Property Day As Integer
        Public Property WeekDay As Integer
        Public Property Hour As Integer
        Public Property Minute As Integer

        ''' <summary>The OA date at which the task is due after its run at lastRun (0 = never: due from the
        ''' start of today); 0 when not planned.</summary>
        Public Function GetNext(ByVal lastRun As Double, ByVal now As Date) As Double
            If Frequence = eTaskFrequence.NotPlanned Then Return 0
            If Frequence = eTaskFrequence.EveryHour Then
                If lastRun = 0 Then Return now.ToOADate()
                Dim minutes As Integer = Hour * 60 + Minute
                Return Date.FromOADate(lastRun).AddMinutes(If(minutes > 0, minutes, 60)).ToOADate()
            End If
            Dim after As Date = If(lastRun = 0, now.Date, Date.FromOADate(lastRun))
            Dim slot As Date = after.Date.AddHours(Hour).AddMinutes(Minute)
            While slot <= after OrElse Not IsDay(slot)
                slot = slot.AddDays(1)
            End While
            Return slot.ToOADate()
        End Function

        Private Function IsDay(ByVal d As Date) As Boolean
            Select Case Frequence
                Case eTaskFrequence.EveryMonth
                    Return d.Day = Math.Max(1, Math.Min(Day, Date.DaysInMonth(d.Year, d.Month)))
                Case eTaskFrequence.EveryWeek
                    Return CInt(d.DayOfWeek) = WeekDay
            End Select
            Return True
        End Function
    End Class

End Namespace
