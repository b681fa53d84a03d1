Namespace SyvonixProcess

    ''' <summary>Runs a program; when IsWait, waits up to TimeOut ms (-1: no limit) and fails on a non-zero exit code.</summary>
    Public Class Process
        ''' <summary>
        ''' With the defaults "" and -1, the program gets no arguments and a wait has no time limit.
        ''' </summary>
        Public Property FilePath As String = ""
        Public Property Parameters As String = ""
        Public Property IsWait As Boolean
        Public Property TimeOut As Long = -1
        Public Property IsAllowToSleep As Boolean
        Private _lastException As Exception

        Public ReadOnly Property LastException As Exception
            Get
                Return _lastException
            End Get
        End Property

        ''' <summary>
        ''' Returns False with the reason in LastException on any failure: a start error, a timeout
        ''' or a non-zero exit. Without IsWait it returns True as soon as the process starts and
        ''' never sees its exit code.
        ''' </summary>
        Public Function Start() As Boolean
            Try
                Using p As Diagnostics.Process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo(FilePath, Parameters) With {.UseShellExecute = False, .CreateNoWindow = True})
                    If Not IsWait Then Return True
                    ' TimeOut is capped at Integer.MaxValue, and -1 passes through as an infinite
                    ' wait; a value below -1 makes WaitForExit throw, which also ends in False.
                    If Not p.WaitForExit(CInt(Math.Min(TimeOut, Integer.MaxValue))) Then
                        ' A timed-out program is killed before the failure is raised, so it does
                        ' not keep running.
                        p.Kill()
                        Throw New TimeoutException(FilePath & " did not end within " & TimeOut & " ms")
                    End If
                    If p.ExitCode <> 0 Then Throw New Exception(FilePath & " ended with the code " & p.ExitCode)
                End Using
                Return True
            Catch ex As Exception
                _lastException = ex
                Return False
            End Try
        End Function
    End Class

End Namespace
