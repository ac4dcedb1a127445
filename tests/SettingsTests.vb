Imports FirebirdSql.Data.FirebirdClient
Imports ServiceStack.Text

''' <summary>
''' Drives the settings, licence and database endpoints of the shared service and checks, through
''' BackendSettings.Load, what each call leaves in the saved settings file. Tests that change shared
''' state put it back. The garbage settings file is overwritten by saving the worker's settings, and
''' the licence changed in the database test is replaced with a new one in Finally.
''' </summary>
<Collection("service")>
Public Class SettingsTests
    Private ReadOnly _f As ServiceFixture

    Public Sub New(f As ServiceFixture)
        _f = f
    End Sub

    <Fact>
    Public Sub BackupSettingsSurviveARestartButTheDefaultLocationIsRebuilt()
        Dim put As New ServerBackupSettings With {.backups2keep = 7, .DefaultBackupLocation = New ServerBackupLocation With {.Path = "/elsewhere"}}
        Assert.Equal(200, ServiceFixture.Api("PUT", "/backupsettings", put).Item1)
        Assert.Equal(7, ServiceFixture.ApiGet(Of ServerBackupSettings)("/backupsettings").backups2keep)
        Dim loaded = BackendSettings.Load()
        Assert.Equal(7, loaded.Backup.backups2keep)
        ' backups2keep survives the reload, but the location sent as /elsewhere is not kept: it
        ' comes back as the backup folder under DefaultDatabasePath, with Compress and WithImages
        ' set.
        Assert.Equal(IO.Path.Combine(loaded.DefaultDatabasePath, "backup"), loaded.Backup.DefaultBackupLocation.Path)
        Assert.True(loaded.Backup.DefaultBackupLocation.Compress And loaded.Backup.DefaultBackupLocation.WithImages)
        Assert.Equal("shop", loaded.ServerInfo.databases.Single().DatabaseName)

        ' A file that can't be read leaves the defaults.
        IO.File.WriteAllText(IO.Path.Combine(BackendSettings.AppPath, "backend.settings"), "garbage")
        ' The unreadable file loads as defaults, so no databases are registered.
        Assert.Empty(BackendSettings.Load().ServerInfo.databases)
        ' Rewrites the file from the running worker's settings, so later tests that call Load see
        ' shop again.
        _f.Work.BackendSettings.Save()
    End Sub

    <Fact>
    Public Sub TheLicenceIsATrialAndRefusesKeys()
        Dim lic = ServiceFixture.ApiGet(Of ServerInfo)("/serverinfo").License
        Assert.Equal("Trial", lic.Status)
        ' The trial is valid and allows one company.
        Assert.True(lic.Valid And lic.IsTrial)
        Assert.Equal(1, lic.Companies)
        ' An empty licence key is refused with 400 and a plain-text reason.
        Assert.Equal(Tuple.Create(400, "License key not provided"), ServiceFixture.Api("POST", "/license", New ServerLicense))
        Dim res = JsonSerializer.DeserializeFromString(Of ServerLicense)(ServiceFixture.Api("POST", "/license", New ServerLicense With {.license_key = "ABCD-1234"}).Item2)
        Assert.False(res.Valid)
        Assert.Equal("The license key is not valid", res.Status)
        ' The rejected key leaves the worker on the trial and stores no key.
        Assert.True(_f.Work.License.IsTrialLicense)
        Assert.Null(ServiceFixture.ApiGet(Of ServerLicense)("/license").license_key)
    End Sub

    <Fact>
    Public Sub TheLicenceServerCallsFailWithTheirReason()
        For Each p In {"buynow", "retail_register", "renewviainternet"}
            Dim res = JsonSerializer.DeserializeFromString(Of GenericResponse)(ServiceFixture.Api("POST", "/license/" & p, New GenericResponse).Item2)
            Assert.False(res.response)
            Assert.NotEmpty(res.result)
            ' Every call must fail with a non-empty reason; only retail_register's reason is
            ' pinned to a starting text.
            If p = "retail_register" Then Assert.StartsWith("Problem with Internet connection", res.result)
        Next
    End Sub

    <Fact>
    Public Sub DatabasesAreListedReadAndRenamed()
        Dim db = ServiceFixture.ApiGet(Of List(Of ServerDatabase))("/databases").Single()
        Assert.Equal("shop", db.DatabaseName)
        Assert.Equal(ServiceFixture.Db.DatabasePath, db.DatabasePath)
        Dim one = ServiceFixture.ApiGet(Of ServerDatabase)("/databases/shop1")
        ' FileSize must match the size of the file on disk.
        Assert.Equal(New IO.FileInfo(db.DatabasePath).Length, one.FileSize)
        Assert.True(one.Connections > 0)
        Assert.Equal(404, ServiceFixture.Api("GET", "/databases/nope").Item1)
        ' A PUT carrying only a Description renames the database, and the reloaded settings show
        ' the change was saved.
        Assert.Equal(200, ServiceFixture.Api("PUT", "/databases/shop1", New ServerDatabase With {.Description = "Renamed"}).Item1)
        Assert.Equal("Renamed", BackendSettings.Load().ServerInfo.databases.Single().Description)
        Assert.Equal(404, ServiceFixture.Api("PUT", "/databases/nope", New ServerDatabase).Item1)
    End Sub

    <Fact>
    Public Sub AddingAndRemovingDatabasesFollowTheLicenceAndTasks()
        Dim db2 As New ServerDatabase With {.ID = "shop2", .DatabaseName = "shop2", .DatabasePath = IO.Path.Combine(ServiceFixture.Folder, "shop2.fdb")}
        FbConnection.CreateDatabase(AppCore.AppClass.createFirebirdConnectionStringBuilder(_f.Work.Server, db2).ToString(), overwrite:=True)
        ' A database given only an ID is rejected with 500 and "Invalid".
        Assert.Equal(Tuple.Create(500, "Invalid"), ServiceFixture.Api("POST", "/databases", New ServerDatabase With {.ID = "x"}))
        ' On the trial, both adding and deleting are refused with 402.
        Assert.Equal(402, ServiceFixture.Api("POST", "/databases", db2).Item1)
        Assert.Equal(402, ServiceFixture.Api("DELETE", "/databases/shop1").Item1)
        Try
            _f.Work.License.IsTrialLicense = False
            ' With the trial flag cleared, adding is still refused until number_companies is
            ' raised to 2 to make room for shop2.
            Assert.Equal(402, ServiceFixture.Api("POST", "/databases", db2).Item1)
            _f.Work.License.number_companies = 2
            ' While the lock is held after an upgrade has been started, adding answers 503; once
            ' it is released, the task can finish.
            SyncLock BackendWorkClass.DDXLOCK
                _f.Work.DatabasesUpgradeStart()
                Assert.Equal(503, ServiceFixture.Api("POST", "/databases", db2).Item1)
            End SyncLock
            _f.WaitForTasks()
            Assert.Equal(200, ServiceFixture.Api("POST", "/databases", db2).Item1)
            _f.WaitForTasks()
            Assert.Equal({"shop1", "shop2"}, BackendSettings.Load().ServerInfo.databases.Select(Function(d) d.ID))
            ' A count of 4 means the added database was given all four named tables.
            Assert.Equal(4, _f.Ddx(db2.DatabasePath).getSQLvalues("SELECT COUNT(*) AS N FROM RDB$RELATIONS WHERE RDB$RELATION_NAME IN ('C_DOCUMENT_IMAGE', 'CORE_QUEUE', 'STOCK_ITEM', 'STOCK_MOVEMENT')")(0)("N"))
            Assert.Equal(200, ServiceFixture.Api("DELETE", "/databases/shop2").Item1)
            Assert.Equal({"shop1"}, BackendSettings.Load().ServerInfo.databases.Select(Function(d) d.ID))
        Finally
            ' Puts a new licence in place, so the changes to IsTrialLicense and number_companies
            ' do not reach other tests.
            _f.Work.License = New AppCore.License()
        End Try
    End Sub
End Class
