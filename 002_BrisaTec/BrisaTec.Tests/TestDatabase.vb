<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Databases made once by Databases/create_databases.py from the shipped SQL files, and a settings file pointing at them.</summary>
Public Module TestDatabase

    Public ReadOnly Folder As String = CreateDatabases()

    Private Function CreateDatabases() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "brisatec-tests-" & Guid.NewGuid().ToString("N")) & "/"
        LayOutDatabases(dir)
        File.WriteAllText(dir & "settings.xml", "<settings><add key=""DbFolder"" value=""" & dir & """/><add key=""ReportDb"" value=""" & dir & "BrisaTecReport.mdb""/>" &
            "<add key=""csReportQueryString"" value=""" & dir & "BrisaTecReport.mdb""/><add key=""NumberOfAttempts"" value=""3""/><add key=""LockDuration"" value=""10""/></settings>")
        Environment.SetEnvironmentVariable("BRISATEC_SETTINGS", dir & "settings.xml")
        SyvonixCommon.AppContext.LoadDefaultContext("Tests", False)
        Return dir
    End Function

    ''' <summary>Lays the databases out in dir as the site does, through Databases/create_databases.py.</summary>
    Public Sub LayOutDatabases(ByVal dir As String)
        Dim root As DirectoryInfo = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(root.FullName, "BrisaTec.sln"))
            root = root.Parent
        End While
        Dim script As String = Path.Combine(root.FullName, "002_BrisaTec", "src", "Databases", "create_databases.py")
        Dim creation As Diagnostics.Process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("python3", """" & script & """ """ & dir & """") With {.UseShellExecute = False})
        creation.WaitForExit()
        If creation.ExitCode <> 0 Then Throw New InvalidOperationException("The shipped SQL files do not create the databases.")
    End Sub

End Module
