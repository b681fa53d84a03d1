Namespace SyvonixCommon

    ''' <summary>The context of the running program: its name and its settings.</summary>
    Public Class AppContext

        Private Shared _appName As String = ""
        Private Shared _isWeb As Boolean

        ''' <summary>Loads the shared settings file for the program named appName.</summary>
        Public Shared Sub LoadDefaultContext(ByVal appName As String, ByVal isWeb As Boolean)
            _appName = appName
            _isWeb = isWeb
            AppSettings.GetInstance().Reload()
        End Sub

        ''' <summary>The folder under which the web site keeps the temporary files of its sessions.</summary>
        Public Shared Function GetTempRootDirectory() As String
            Return AppSettings.GetInstance()(AppSettings.eKey.PhysicalAppPath) & "Output\"
        End Function

    End Class

End Namespace
