Imports System.Net
Imports System.Net.Sockets
Imports SyvonixCommon
Imports SyvonixExchange

''' <summary>The configuration jobs through the library the pages call (the pages themselves are tried against the running site).</summary>
Public Class ConfigurationTests

    Private Shared ReadOnly Folder As String = TestDatabase.Folder

    <Fact>
    Public Sub LicenceStaysNotValidAndRefusesAnUploadedFile()
        ' UpdateLicense keeps the same licence object. It stays not valid and names new.avlic in
        ' its LastException.
        AppSettings.GetInstance()(AppSettings.eKey.PhysicalAppPath) = Folder
        Dim licence As ILicense = LicenseFactory.GetLicense()
        LicenseFactory.UpdateLicense(Folder & "new.avlic")
        Assert.Same(licence, LicenseFactory.GetLicense())
        Assert.Equal(eLicenceState.eNotValid, licence.GetState())
        Assert.Contains("new.avlic", licence.LastException.Message)
        ' A licence that is not valid refuses Save, grants 0 users and reports a false activation
        ' flag.
        Assert.False(licence.Save())
        Assert.Equal(0, licence.MaxUsers)
        Assert.False(BrisaTec.mdUsefull.GetBoolean(licence(eLicenceInfo.DundasActivation)))
        ' GenerateLicenceKey writes a request file naming this machine and the server count.
        ' Feeding that file back as a licence leaves it not valid, with 0 surveys.
        Dim request As String = licence.GenerateLicenceKey()
        Assert.Contains("<MachineName>" & MachineInfo.GetName() & "</MachineName><ServerCount>" & ServerFactory.GetServerCount() & "</ServerCount>", File.ReadAllText(request))
        LicenseFactory.UpdateLicense(request)
        Assert.Equal(eLicenceState.eNotValid, licence.GetState())
        Assert.Equal(0, licence.MaxSurveys)
    End Sub

    <Fact>
    Public Sub StatisticsDaysBeforeTheChosenDateAreTheOlderFiles()
        ' 10/12/2026 gives 20261210, so the string is read day first as 10 December.
        Assert.Equal("20261210", BrisaTec.mdUsefull.TransformDateToString("10/12/2026", "yyyyMMdd"))
        ' With False, GetFileName returns Stats20261201.txt with its extension. GetFileExtension
        ' returns txt without the dot.
        Assert.Equal("Stats20261201.txt", BrisaTec.mdUsefull.GetFileName(Folder & "Logs\Stats20261201.txt", False))
        Assert.Equal("txt", BrisaTec.mdUsefull.GetFileExtension("Logs\Stats20261201.txt"))
    End Sub

    <Fact>
    Public Sub StorageUrlAndTitleAreKeptAcrossAReload()
        Dim settings As AppSettings = AppSettings.GetInstance()
        settings(AppSettings.eKey.URLForHelp) = "http://127.0.0.1:8088/help"
        ' The title is encoded for XML before it is stored and decoded after Reload, giving back A
        ' & <B>. Save followed by Reload shows both values survive the stored settings.
        settings(AppSettings.eKey.AppToolBarTitle) = BrisaTec.mdUsefull.HtmlEncodeToXml("A & <B>")
        settings.Save()
        settings.Reload()
        Assert.Equal("http://127.0.0.1:8088/help", settings(AppSettings.eKey.URLForHelp))
        Assert.Equal("A & <B>", BrisaTec.mdUsefull.HtmlDecodeFromXml(settings(AppSettings.eKey.AppToolBarTitle)))
    End Sub

    <Fact>
    Public Sub DatabaseBackupIsACopyAndCompactKeepsTheData()
        ' DoBackup copies the database into Folder under a name starting BrisaTec_ and returns its
        ' path. The copy is opened and still has admin as user 1.
        Dim backup As String = SyvonixDAL.DbFile.DoBackup(Folder & "BrisaTec.mdb", Folder)
        Assert.StartsWith("BrisaTec_", Path.GetFileName(backup))
        Dim dr As IDataReader = QueryFactory.GetQuery(backup).GetReader("SELECT UserLogin FROM AV_Users WHERE UserId=1")
        Assert.True(dr.Read())
        Assert.Equal("admin", dr("UserLogin"))
        Assert.True(SyvonixDAL.DbFile.Compact(Folder & "BrisaTecReport.mdb"))
        ' A missing source gives an empty path and sets DbFile's shared LastException.
        Assert.Equal("", SyvonixDAL.DbFile.DoBackup(Folder & "missing.mdb", Folder))
        Assert.NotNull(SyvonixDAL.DbFile.LastException)
    End Sub

    Private Shared Function FreePort() As Integer
        ' Binding port 0 lets the OS choose a free loopback port. The listener is stopped so the
        ' caller can hand that port to a service.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    <Fact>
    Public Sub ServerPortsAreSavedForTheServerAndItsServices()
        Dim server As IServer = ServerFactory.GetCurrentServer()
        Assert.Equal(MachineInfo.GetName(), server.Name)
        Dim port As Integer = FreePort()
        ' Saving the server stores the port in its row and copies it into the Port_AVS setting.
        server.BrisaTecServer.Port = port
        Assert.True(server.Save())
        Assert.Equal(port, ServerFactory.GetServer(server.Id).BrisaTecServer.Port)
        Assert.Equal(port.ToString(), AppSettings.GetInstance().GetValue("Port_AVS"))
        Assert.Equal(1, ServerFactory.GetRootServerCollection().Count)
    End Sub

    <Fact>
    Public Sub ServiceStandInAnswersTheStateItKeeps()
        Dim server As IServer = ServerFactory.GetCurrentServer()
        server.BrisaTecServer.Port = FreePort()
        server.AVTasksManager.Port = FreePort()
        server.Save()
        ' A Python script is started directly, without the shell, to answer on the ports just
        ' saved.
        Using stub As Diagnostics.Process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("python3", Path.Combine(TestDatabase.Root, "stubs", "BrisaTecServer.py")) With {.UseShellExecute = False})
            Dim remote As IRemoteCall = RemoteFactory.GetRemoteCall(eRemoteService.AVS)
            Dim state As New HashList()
            ' The test polls up to 50 times, 200 ms apart (about ten seconds), until
            ' GetServerState returns XML that HashList.FromXml accepts.
            For i As Integer = 1 To 50
                If state.FromXml(remote.CallAndWaitResponse(server, "GetServerState")) Then Exit For
                Threading.Thread.Sleep(200)
            Next
            Assert.Equal("Started", state("BrisaTecServer"))
            Assert.Equal("Stopped", state("AVTasksManager"))
            ' Call sends StopAVS without waiting for a reply. The CallAndWaitResponse that follows
            ' reads the changed state.
            remote.Call(server, "StopAVS")
            state.FromXml(remote.CallAndWaitResponse(server, "GetServerState"))
            Assert.Equal("Stopped", state("BrisaTecServer"))
            stub.Kill()
        End Using
    End Sub

    ''' <summary>The page run as the site runs it for one request with the query given.</summary>
    Private Shared Sub Run(ByVal page As Web.UI.Page, ByVal query As String)
        ' A bare HttpContext, with the given query and a response written to a StringWriter, runs
        ' the page through ProcessRequest without any web server.
        page.ProcessRequest(New Web.HttpContext(New Web.HttpRequest("", "http://127.0.0.1:8088/page.aspx", query), New Web.HttpResponse(New StringWriter())))
    End Sub

    Private Class BackupPage
        Inherits BrisaTec.DatabasesManagementIFrame
        Public Function Listed() As ArrayList
            ' MyRepeater gets a fresh Repeater before the run. Afterwards its DataSource holds one
            ' Hashtable per backup, with FileName and CreationDate.
            MyRepeater = New Web.UI.WebControls.Repeater()
            Run(Me, "db=0")
            Return CType(MyRepeater.DataSource, ArrayList)
        End Function
        Public ReadOnly Property Latest As String
            Get
                Return m_strLatestBackup
            End Get
        End Property
    End Class

    Private Class LogPage
        Inherits BrisaTec.LogEvent
        ''' <summary>
        ''' The page runs with an empty query, and this returns the deletion date it sets by
        ''' default.
        ''' </summary>
        Public Function DefaultDeletionDate() As String
            Run(Me, "")
            Return m_strDateMin
        End Function
    End Class

    ''' <summary>Files named by date in folder, made in no order of their names.</summary>
    Private Shared Sub MakeDated(ByVal folder As String, ByVal format As String)
        Directory.CreateDirectory(folder)
        ' The days are written January, March, February, so the assertions depend on the pages
        ' ordering files by the date in their names.
        For Each day As String In {"20990101", "20990301", "20990201"}
            File.WriteAllText(folder & String.Format(format, day), "")
        Next
    End Sub

    <Fact>
    Public Sub LatestBackupIsTheNewestFileAndDefaultLogDeletionDateTheOldest()
        Dim settings As AppSettings = AppSettings.GetInstance()
        settings(AppSettings.eKey.InstallRoot) = Folder & "install/"
        MakeDated(Folder & "install/ServerResources/DbBackup/", "BrisaTec_{0}120000.mdb")
        Dim page As New BackupPage()
        Dim listed As ArrayList = page.Listed()
        Assert.Equal(3, listed.Count)
        ' The newest file, 20990301, is listed last, and its CreationDate is the latest backup the
        ' page keeps.
        Assert.Equal("BrisaTec_20990301120000.mdb", CType(listed(2), Hashtable)("FileName"))
        Assert.Equal(CType(listed(2), Hashtable)("CreationDate"), page.Latest)
        settings(AppSettings.eKey.ClientDirectory) = Folder & "client/"
        MakeDated(Folder & "client/Logs/", "{0}_TraceLog.xml")
        ' The oldest log, 20990101, gives the default deletion date 01/01/2099.
        Assert.Equal("01/01/2099", New LogPage().DefaultDeletionDate())
    End Sub

End Class
