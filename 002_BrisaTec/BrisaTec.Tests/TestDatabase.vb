<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Databases made once by Databases/create_databases.py from the shipped SQL files, and a settings file pointing at them.</summary>
Public Module TestDatabase

    ''' <summary>The checkout's folder, the one that holds BrisaTec.sln.</summary>
    Public ReadOnly Root As String = FindRoot()

    Public ReadOnly Folder As String = CreateDatabases()

    Private Function FindRoot() As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(dir.FullName, "BrisaTec.sln"))
            dir = dir.Parent
        End While
        Return dir.FullName
    End Function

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
        Dim script As String = Path.Combine(Root, "002_BrisaTec", "src", "Databases", "create_databases.py")
        Dim creation As Diagnostics.Process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("python3", """" & script & """ """ & dir & """") With {.UseShellExecute = False})
        creation.WaitForExit()
        If creation.ExitCode <> 0 Then Throw New InvalidOperationException("The shipped SQL files do not create the databases.")
    End Sub

    ''' <summary>A request of the site to url with that query, signed in with that session id ("" for none); System.Web reads its settings from Folder.</summary>
    Public Function NewRequest(ByVal url As String, ByVal sessionId As String, Optional ByVal query As String = "") As Web.HttpContext
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".appPath", Folder)
        Dim context As New Web.HttpContext(New Web.HttpRequest("", url, query), New Web.HttpResponse(New StringWriter()))
        context.Request.Cookies.Add(New Web.HttpCookie(SyvonixCommon.AppContext.SESSION_COOKIE, sessionId))
        Return context
    End Function

    ''' <summary>Runs action in a web request with that query, signed in as login unless it is "" (the site's folder lets System.Web read its settings).</summary>
    Public Sub InRequest(ByVal login As String, ByVal action As Action, Optional ByVal query As String = "")
        Dim session As SyvonixCommon.AppContext.UserSession = If(login = "", Nothing, SyvonixCommon.AppContext.CreateSession(New SyvonixUsers.User(SyvonixUsers.User.FindByLogin(login))))
        System.Web.HttpContext.Current = NewRequest("http://127.0.0.1/", If(session Is Nothing, "", session.Id), query)
        Try
            action()
        Finally
            System.Web.HttpContext.Current = Nothing
            If session IsNot Nothing Then SyvonixCommon.AppContext.RemoveSession(session.Id)
        End Try
    End Sub

    ''' <summary>The sample survey's data file (stubs/SurveyData/Sample.qes) copied into Folder, the survey folder of the settings.</summary>
    Public Sub LayOutSample()
        File.Copy(Path.Combine(Root, "stubs", "SurveyData", "Sample.qes"), Folder & "Sample.qes", True)
        SyvonixCommon.AppSettings.GetInstance()(SyvonixCommon.AppSettings.eKey.SurveyDirectory) = Folder
    End Sub

End Module
