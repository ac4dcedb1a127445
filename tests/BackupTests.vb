Imports ServiceStack.Text

''' <summary>
''' Runs backups through the shared service and checks what they leave behind. The constructor gives
''' every test an empty backup folder and exactly one row in C_DOCUMENT_IMAGE. Backup posts the
''' request and gathers what the publisher sends. The facts then inspect the files on disk: they
''' test and unpack 7z archives with 7za, and restore backups with gbak to count their image rows.
''' The tests share one running service, so they wait for its tasks before looking at results.
''' </summary>
<Collection("service")>
Public Class BackupTests
    Private ReadOnly _f As ServiceFixture
    ''' <summary>
    ''' Lives under the fixture's temporary folder and is deleted per test, so Files() sees only the
    ''' backups made by the current test.
    ''' </summary>
    Private ReadOnly _location As String = IO.Path.Combine(ServiceFixture.Folder, "backups")

    Public Sub New(f As ServiceFixture)
        _f = f
        ' xUnit builds a new instance for each fact, so this reset runs before every test; the
        ' single image row is what a backup taken with images must carry over.
        If IO.Directory.Exists(_location) Then IO.Directory.Delete(_location, True)
        ImageRows(ServiceFixture.Db.DatabasePath, "DELETE FROM C_DOCUMENT_IMAGE")
        ImageRows(ServiceFixture.Db.DatabasePath, "INSERT INTO C_DOCUMENT_IMAGE (ID) VALUES (1)")
    End Sub

    Private Function ImageRows(path As String, Optional sql As String = Nothing) As Integer
        Dim ddx = _f.Ddx(path)
        If sql IsNot Nothing Then ddx.runSQL(sql)
        ' The count arrives as the value under the alias N in the first row's dictionary and is
        ' narrowed to Integer on return.
        Return ddx.getSQLvalues("SELECT COUNT(*) AS N FROM C_DOCUMENT_IMAGE")(0)("N")
    End Function

    ''' <summary>
    ''' Restores a backup with gbak; answers its image rows.
    ''' </summary>
    Private Function RestoredImageRows(bkp As String) As Integer
        ' A fresh name for each restore, so restores in one test never land on the same file.
        Dim restored = IO.Path.Combine(ServiceFixture.Folder, Guid.NewGuid().ToString() & ".fdb")
        ' gbak -c creates a new database from the backup file; the target is written as
        ' host/port:path, so the restore goes through the Firebird server on port 55504 of this
        ' machine.
        Dim gbak = Process.Start("gbak", String.Format("-c -user SYSDBA -password masterke ""{0}"" {1}/55504:{2}", bkp, My.Computer.Name, restored))
        Assert.Equal(0, gbak.WaitForExitAndCode())
        Return ImageRows(restored)
    End Function

    ''' <summary>
    ''' Posts a backup of the test database and answers what the publisher sent until it ended.
    ''' </summary>
    Private Function Backup(id As String, location As ServerBackupLocation, last As String) As String
        ' The subscriber is opened before the request is posted, so frames sent while the task
        ' runs can reach it.
        Using sub1 As New Subscriber("tcp://127.0.0.1:55501")
            Dim task = JsonSerializer.DeserializeFromString(Of ServerTask)(ServiceFixture.Api("POST", "/backup", New BackupOneRequest With {.Database = New ServerDatabase With {.ID = id}, .BackupLocation = location}).Item2)
            Dim frames = sub1.Until(last, 60)
            _f.WaitForTasks()
            ' One frame must carry both the task ID and the closing text, and the next-to-last
            ' frame must read servertaskprogress.
            Assert.Contains(frames, Function(fr) fr.Contains(task.TaskID) AndAlso fr.Contains(last))
            Assert.Equal("servertaskprogress", frames(frames.Count - 2))
            ' Joined with line feeds so callers can search every frame at once with Contains.
            Return String.Join(vbLf, frames)
        End Using
    End Function

    Private Function Files() As String()
        ' Sorted by name: a dated name such as shop_20261215_101010 sorts before shop_Latest
        ' because digits come before letters, which the facts rely on when they index names.
        Return IO.Directory.GetFiles(_location).Select(Function(p) IO.Path.GetFileName(p)).OrderBy(Function(n) n).ToArray()
    End Function

    <Fact>
    Public Sub CompressedBackupWithImagesIsAGood7zArchive()
        Dim progress = Backup("shop1", New ServerBackupLocation With {.Path = _location, .Compress = True, .WithImages = True}, "Compression Completed")
        Assert.Contains("Backup Done for shop", progress)
        Dim names = Files()
        ' Expects exactly two archives: the dated one and the shop_Latest copy.
        Assert.Equal(2, names.Length)
        Assert.Matches("^shop_\d{8}_\d{6}\.bkp\.7z$", names(0))
        Assert.Equal("shop_Latest.bkp.7z", names(1))
        Dim unpacked = IO.Path.Combine(ServiceFixture.Folder, "unpacked")
        For Each n In names
            ' 7za t tests an archive's integrity; exit code 0 means it is intact.
            Assert.Equal(0, Process.Start("7za", String.Format("t ""{0}""", IO.Path.Combine(_location, n))).WaitForExitAndCode())
        Next
        Process.Start("7za", String.Format("x -y -o""{0}"" ""{1}""", unpacked, IO.Path.Combine(_location, names(1)))).WaitForExitAndCode()
        ' Single() also asserts that the archive held exactly one file; that restored backup must
        ' keep the one image row.
        Assert.Equal(1, RestoredImageRows(IO.Directory.GetFiles(unpacked).Single()))
    End Sub

    <Fact>
    Public Sub BackupWithoutImagesLeavesTheOriginalsImages()
        Backup("shop1", New ServerBackupLocation With {.Path = _location}, "Rolling backup maintenance")
        ' Without WithImages the restored backup has 0 image rows, while the live database still
        ' has its 1, so images are left out of the copy rather than removed from the original.
        Assert.Equal(0, RestoredImageRows(IO.Path.Combine(_location, "shop_Latest.bkp")))
        Assert.Equal(1, ImageRows(ServiceFixture.Db.DatabasePath))
        Assert.Matches("^shop_\d{8}_\d{6}\.bkp$", Files()(0))
    End Sub

    <Fact>
    Public Sub RollingBackupsKeepBackups2keepPlusOne()
        ' With 1 to keep, three backups should leave two dated files plus shop_Latest.bkp plus the
        ' shop2 file: 4 in all.
        _f.Work.BackendSettings.Backup.backups2keep = 1
        ' Another database whose name begins with this one's keeps its older backup.
        Dim other = IO.Path.Combine(_location, "shop2_20200101_000000.bkp")
        IO.Directory.CreateDirectory(_location)
        IO.File.WriteAllText(other, "")
        For i = 1 To 3
            ' Waits over a second so each backup gets a distinct six-digit time in its name and
            ' none overwrites another.
            Threading.Thread.Sleep(1100)
            Backup("shop1", New ServerBackupLocation With {.Path = _location, .WithImages = True}, "Rolling backup maintenance")
        Next
        Assert.Equal(4, Files().Length)
        Assert.Contains("shop_Latest.bkp", Files())
        Assert.True(IO.File.Exists(other))
    End Sub

    <Fact>
    Public Sub AnUnknownDatabasePublishesTheFailure()
        ' No location and an ID that is not registered; the failure must still arrive as a
        ' published progress frame.
        Backup("nope", Nothing, "Unknown database nope")
        ' The service must keep answering requests after the failed task.
        Assert.Equal("Hello,Ann", ServiceFixture.ApiGet(Of HelloResponse)("/hello/Ann").Result)
    End Sub

    <Fact>
    Public Sub DatabaseNameComesBackFromTheBackupFileName()
        ' The name is cut from the .bkp suffix, a _Latest tag or a trailing _date_time pair, after
        ' the directory is dropped. Spaces are removed ("my shop" gives "myshop"), while
        ' underscores inside the name stay ("my_shop_a").
        Assert.Equal("shop", BackupRestore._databasename_from_backup_filename("shop.bkp"))
        Assert.Equal("shop", BackupRestore._databasename_from_backup_filename("shop_Latest.bkp"))
        Assert.Equal("myshop", BackupRestore._databasename_from_backup_filename("/x/my shop_20261215_101010.bkp"))
        Assert.Equal("my_shop_a", BackupRestore._databasename_from_backup_filename("my_shop_a_20261215_101010.bkp"))
    End Sub
End Class

''' <summary>
''' Lets a started process be awaited and its exit code checked in one expression.
''' </summary>
Module ProcessExtensions
    <Runtime.CompilerServices.Extension>
    Function WaitForExitAndCode(p As Process) As Integer
        p.WaitForExit()
        Return p.ExitCode
    End Function
End Module
