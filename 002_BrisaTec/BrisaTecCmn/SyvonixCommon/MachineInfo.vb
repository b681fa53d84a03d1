Namespace SyvonixCommon

    Public Class MachineInfo

        ''' <summary>The name of this server in AV_Servers.</summary>
        Public Shared Function GetName() As String
            Return Environment.MachineName
        End Function

    End Class

End Namespace
