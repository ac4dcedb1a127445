Imports ServiceStack.Text

''' <summary>
''' The "service" collection gives every test class in it one shared ServiceFixture, and xUnit runs
''' tests of one collection one after another, so these tests can rely on the running service and on
''' files it reads.
''' </summary>
<Collection("service")>
Public Class StartTests
    ''' <summary>
    ''' This is stored from the constructor, but the tests call the fixture's shared members
    ''' directly.
    ''' </summary>
    Private ReadOnly _f As ServiceFixture

    Public Sub New(f As ServiceFixture)
        _f = f
    End Sub

    <Fact>
    Public Sub HelloAnswersAndVerbsWithoutHandlerAnswer405()
        ' A handled route returns its DTO, a known route without a DELETE handler gives 405, and
        ' an unknown route gives 404.
        Assert.Equal("Hello,Ann", ServiceFixture.ApiGet(Of HelloResponse)("/hello/Ann").Result)
        Assert.Equal(405, ServiceFixture.Api("DELETE", "/serverinfo").Item1)
        Assert.Equal(404, ServiceFixture.Api("GET", "/nothing").Item1)
    End Sub

    <Fact>
    Public Sub ServerInfoNamesHostPortsAndVersion()
        Dim si = ServiceFixture.ApiGet(Of ServerInfo)("/serverinfo")
        Dim host = My.Computer.Name
        Assert.Equal(host, si.server_hostname)
        Assert.Contains("127.0.0.1", si.IPaddresses)
        ' The REST endpoint is on port 55503, the publisher on 55501 and Firebird on 55504, all
        ' named by the machine name, not by an IP address.
        Assert.Equal(String.Format("http://{0}:55503", host), si.server_url_restws)
        Assert.Equal(String.Format("tcp://{0}:55501", host), si.server_url_pub)
        Assert.Equal(AppCore.Utils.uniqueHardwareID, si.server_id)
        Assert.Equal(55504, si.server_firebird_port)
        Assert.Equal(GetType(Backend).Assembly.GetName().Version.ToString(), si.version)
    End Sub

    <Fact>
    Public Sub SettingsNameTheFoldersAndIniPathWinsWhenItExists()
        Dim ini = IO.Path.Combine(BackendSettings.AppPath, "settings.ini")
        Try
            ' An ini whose folder exists overrides the default database path.
            IO.File.WriteAllText(ini, "[general]" & vbLf & "defaultdatabasepath=" & ServiceFixture.Folder)
            Assert.Equal(ServiceFixture.Folder, BackendSettings.Load().DefaultDatabasePath)
            ' A path that does not exist is ignored, and Load falls back instead of failing.
            IO.File.WriteAllText(ini, "[general]" & vbLf & "defaultdatabasepath=/no/such/folder")
            Assert.Equal(BackendSettings.FallbackDefaultDatabasePath, BackendSettings.Load().DefaultDatabasePath)
        Finally
            ' The ini is deleted before /settings is read below, so that request must report the
            ' fallback folder.
            IO.File.Delete(ini)
        End Try
        Dim s = ServiceFixture.ApiGet(Of ServerSettings)("/settings")
        Assert.Equal(BackendSettings.AppPath, s.AppFolder)
        Assert.Equal(BackendSettings.FallbackDefaultDatabasePath, s.DefaultDatabaseFolder)
        Assert.Equal(BackendSettings.ServerFilePath, s.FileFolder)
    End Sub

    <Fact>
    Public Sub UpdateIsAvailableOnlyWhileTheFrontendUpdateIsThere()
        Dim exe = IO.Path.Combine(BackendSettings.ServerFilePath, "siFrontend_Update.exe")
        ' Deleting first makes the check start from a known state whatever an earlier run left
        ' behind.
        IO.File.Delete(exe)
        Dim info = ServiceFixture.ApiGet(Of ProgramUpdateInfo)("/update")
        Assert.False(info.update_available)
        Assert.Equal(String.Format("http://{0}:55503/update/siFrontend_Update.exe", My.Computer.Name), info.frontend.Single())
        Assert.Equal(String.Format("http://{0}:55503/update/siBackend_Update.exe", My.Computer.Name), info.backend.Single())
        IO.File.WriteAllText(exe, "x")
        Assert.True(ServiceFixture.ApiGet(Of ProgramUpdateInfo)("/update").update_available)
        IO.File.Delete(exe)
        ' Asking for the file by name returns that name as a quoted JSON string.
        Assert.Equal("""x.exe""", ServiceFixture.Api("GET", "/update/x.exe").Item2)
    End Sub
    <Fact>
    Public Sub DiscoveryAnnouncesTheServerInfoAgainAndAgain()
        Dim si = ServiceFixture.ApiGet(Of ServerInfo)("/serverinfo")
        Using discovery As New Subscriber("tcp://127.0.0.1:5555")
            ' Because no frame contains "never", this gathers everything published for the full 4
            ' seconds.
            Dim frames = discovery.Until("never", 4)
            Assert.True(frames.Count >= 4)
            ' Frame 0 is the topic and frame 1 is the serialized ServerInfo, decoded as UTF-16 by
            ' Subscriber.
            Assert.Equal("sibackend-discovery", frames(0))
            Dim announced = TypeSerializer.DeserializeFromString(Of ServerInfo)(frames(1))
            Assert.Equal(si.server_hostname, announced.server_hostname)
            Assert.Equal(si.server_url_restws, announced.server_url_restws)
            Assert.Equal(si.version, announced.version)
        End Using

        ' A second publisher on the service's taken port, and a discovery server without its web
        ' service, fail each time: the failures are logged and the restarts come after a pause.
        Dim failures As New log4net.Appender.MemoryAppender
        log4net.Config.BasicConfigurator.Configure(failures)
        Dim publisher As New ServerPublisher(55501), discovery2 As New ServerDiscovery(55502)
        publisher.Start()
        discovery2.Start()
        Threading.Thread.Sleep(2500)
        publisher.Stop()
        discovery2.Stop()
        ' Over 2.5 seconds, two servers that keep failing log at least two errors. An upper bound
        ' of 8 shows the restarts are paced rather than looping.
        Assert.InRange(failures.GetEvents().Count(Function(e) e.Level = log4net.Core.Level.Error), 2, 8)
    End Sub
End Class
