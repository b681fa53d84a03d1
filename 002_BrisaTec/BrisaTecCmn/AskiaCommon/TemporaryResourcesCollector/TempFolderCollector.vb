Imports SyvonixCommon

Namespace BrisaTecCmn.AskiaCommon.TemporaryResourcesCollector

    ''' <summary>
    ''' Deletes the files and session folders of a temporary folder that were last written more than
    ''' MaxSessionTimeOut minutes ago (20 when the setting is not a number).
    ''' </summary>
    Public Class TempFolderCollector
        Implements ICollector

        Private ReadOnly _folder As String

        Public Sub New(ByVal folder As String)
            _folder = folder
        End Sub

        Public Sub Collect() Implements ICollector.Collect
            If Not Directory.Exists(_folder) Then Return
            Dim minutes As Integer = 20
            Dim setting As String = AppSettings.GetInstance()(AppSettings.eKey.MaxSessionTimeOut)
            If MathUsefull.IsNumber(setting) Then minutes = Converter.ToInt(setting)
            Dim limit As Date = Date.Now.AddMinutes(-minutes)
            For Each path As String In Directory.GetFiles(_folder)
                If File.GetLastWriteTime(path) < limit Then TryDelete(path, False)
            Next
            For Each path As String In Directory.GetDirectories(_folder)
                If LastWrite(path) < limit Then TryDelete(path, True)
            Next
        End Sub

        ''' <summary>The newest write time of a folder and of the files in it.</summary>
        Private Shared Function LastWrite(ByVal folder As String) As Date
            Dim latest As Date = Directory.GetLastWriteTime(folder)
            For Each path As String In Directory.GetFiles(folder, "*", SearchOption.AllDirectories)
                Dim written As Date = File.GetLastWriteTime(path)
                If written > latest Then latest = written
            Next
            Return latest
        End Function

        Private Shared Sub TryDelete(ByVal path As String, ByVal isFolder As Boolean)
            Try
                If isFolder Then Directory.Delete(path, True) Else File.Delete(path)
            Catch
                ' A resource still in use stays until the next run.
            End Try
        End Sub

    End Class

End Namespace
