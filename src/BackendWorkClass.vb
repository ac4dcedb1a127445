Imports System.Security.Cryptography
Imports System.Threading
Imports BackendServiceClient

''' <summary>
''' The backend's work: its settings and licence, the registered databases, the background tasks
''' (database upgrade, backup) whose progress goes out as TaskStatus events, and the work queue.
''' </summary>
Public Class BackendWorkClass

    ''' <summary>
    ''' Held around every use of a database through directdata.
    ''' </summary>
    Public Shared ReadOnly DDXLOCK As New Object

    ''' <summary>
    ''' Handlers receive a new ServerTaskProgress for each step of a background task; Progress
    ''' decides which thread they run on.
    ''' </summary>
    Public Event TaskStatus(ts As ServerTaskProgress)

    Public Property BackendSettings As BackendSettings
    Public Property License As AppCore.License

    ''' <summary>
    ''' This is Nothing until setUISyncContext is called. While it is Nothing, handlers run
    ''' synchronously on the pool thread that reports the progress.
    ''' </summary>
    Private _syncContext As SynchronizationContext
    ''' <summary>
    ''' This counts the RunTask work items that are queued or running. It is changed only through
    ''' Interlocked, because several pool threads decrement it.
    ''' </summary>
    Private _tasksRunning As Integer
    ''' <summary>
    ''' This is set only by Start, so Shutdown and AddToQueue need Start to have run first.
    ''' </summary>
    Private _queueWorker As ServerQueueWorker

    ''' <summary>
    ''' The tables each registered database must hold, created by the upgrade where missing.
    ''' </summary>
    Private Shared ReadOnly Schema As String() = {
        "CREATE TABLE C_DOCUMENT_IMAGE (ID INTEGER NOT NULL PRIMARY KEY, IMAGE BLOB)",
        "CREATE TABLE CORE_QUEUE (ID VARCHAR(36) NOT NULL PRIMARY KEY, QUEUE_NAME VARCHAR(100), QKEY VARCHAR(100), QVALUE VARCHAR(4000), DATABASE VARCHAR(255))",
        "CREATE TABLE STOCK_ITEM (ID INTEGER NOT NULL PRIMARY KEY, STOCK_LEVEL NUMERIC(18,4))",
        "CREATE TABLE STOCK_MOVEMENT (ID INTEGER NOT NULL PRIMARY KEY, ITEM_ID INTEGER NOT NULL, QUANTITY NUMERIC(18,4) NOT NULL)"}

    ''' <summary>
    ''' TaskStatus events are raised on the context of the thread that calls this, where it has one.
    ''' </summary>
    Public Sub setUISyncContext()
        _syncContext = SynchronizationContext.Current
    End Sub

    Public Sub Start()
        ' The settings must load first: the licence key and the database list that the upgrade
        ' reads both come from them.
        BackendSettings = BackendSettings.Load()
        License = New AppCore.License(BackendSettings.ServerInfo.License.license_key, Nothing, Nothing, Nothing)
        BackendSettings.ValidateLicense(License)
        _queueWorker = New ServerQueueWorker(Me)
        ' This returns at once, and the upgrade runs on a pool thread. Callers can watch
        ' TaskStatus or IsTaskInProgress to see when it ends.
        DatabasesUpgradeStart()
    End Sub

    Public Sub Shutdown()
        ' This needs Start to have run, since _queueWorker is set there.
        _queueWorker.StopRunning()
    End Sub

    Public ReadOnly Property Server As ServerInfo
        Get
            Return BackendSettings.ServerInfo
        End Get
    End Property

    Public ReadOnly Property IsTaskInProgress As Boolean
        Get
            ' This is already true when RunTask returns, because the counter is raised before the
            ' work is queued.
            Return _tasksRunning > 0
        End Get
    End Property

    Public Function getRegisteredDBs() As List(Of ServerDatabase)
        ' The copy is shallow. Tasks can loop over it while the settings list changes, but the
        ' ServerDatabase objects are still shared.
        Return New List(Of ServerDatabase)(BackendSettings.ServerInfo.databases)
    End Function

    Public Function DatabaseCountForLicensing() As Integer
        Return BackendSettings.ServerInfo.databases.Count
    End Function

    Public Sub SaveNewLicense(code As String)
        ' The key is changed in memory before validation. If ValidateLicense throws, Save is not
        ' reached and the file keeps the old key.
        BackendSettings.ServerInfo.License.license_key = code
        License = New AppCore.License(code, Nothing, Nothing, Nothing)
        BackendSettings.ValidateLicense(License)
        BackendSettings.Save()
    End Sub

    Public Sub AddToQueue(request As RequestResponseObjects.Queue)
        _queueWorker.Add(request)
    End Sub

    ''' <summary>
    ''' Each call runs the same PBKDF2 derivation, so EncryptString and DecryptString use the same
    ''' key and IV in any process. The IV is the next 16 bytes of the stream after the 32-byte key.
    ''' </summary>
    Private Shared Function Crypto(encrypt As Boolean) As ICryptoTransform
        Dim aes As Aes = Aes.Create()
        Dim key As New Rfc2898DeriveBytes("sibackend", Text.Encoding.ASCII.GetBytes("backend.settings"))
        aes.Key = key.GetBytes(32)
        aes.IV = key.GetBytes(16)
        Return If(encrypt, aes.CreateEncryptor(), aes.CreateDecryptor())
    End Function

    ''' <summary>
    ''' The string is turned into UTF-8 bytes, AES-encrypted with the default CBC mode and PKCS7
    ''' padding, then encoded as Base64. For example, 5 bytes pad to one 16-byte block, which gives
    ''' 24 Base64 characters. Exactly 16 bytes gain a full padding block and give 44 characters.
    ''' </summary>
    Public Shared Function EncryptString(str As String) As String
        Dim bytes = Text.Encoding.UTF8.GetBytes(str)
        Return Convert.ToBase64String(Crypto(True).TransformFinalBlock(bytes, 0, bytes.Length))
    End Function

    Public Shared Function DecryptString(str As String) As String
        ' Text that is not Base64 throws a FormatException. Bytes not made by EncryptString
        ' usually fail the padding check and throw a CryptographicException.
        Dim bytes = Convert.FromBase64String(str)
        Return Text.Encoding.UTF8.GetString(Crypto(False).TransformFinalBlock(bytes, 0, bytes.Length))
    End Function

    Public Shared Function _database_name_sanitize(name As String) As String
        ' Only letters, digits, underscore and hyphen are kept. For example, "My Shop.fdb" becomes
        ' "MyShopfdb". A name with none of these characters becomes an empty string.
        Return New String(name.Where(Function(c) Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "-"c).ToArray())
    End Function

    Private Function NewDDX(db As ServerDatabase) As directdata.DirectDataContext
        ' Each call opens a new context whose connection string is built from this server's
        ' Firebird host and port and the database's path.
        Return New directdata.DirectDataContext(AppCore.AppClass.createFirebirdConnectionStringBuilder(Server, db).ToString())
    End Function

    ''' <summary>
    ''' Fills the size of the database file and the number of connections open to it.
    ''' </summary>
    Public Sub ServerDatabaseMonitorEnhance(sdb As ServerDatabase)
        ' The path is read as a local file, so a path that does not exist on this machine throws
        ' here and the connection count is never read.
        sdb.FileSize = New IO.FileInfo(sdb.DatabasePath).Length
        ' The query reads the N column of the first row. MON$ATTACHMENTS lists every attachment to
        ' the database, including the one this query opens.
        sdb.Connections = NewDDX(sdb).getSQLvalues("SELECT COUNT(*) AS N FROM MON$ATTACHMENTS")(0)("N")
    End Sub

    Private Sub Progress(taskId As String, msg As String, perc As Integer)
        Dim ts As New ServerTaskProgress With {.TaskID = taskId, .Message = msg, .Percent = perc}
        If _syncContext Is Nothing Then
            RaiseEvent TaskStatus(ts)
        Else
            ' Post is asynchronous, so a handler may run after the task has already finished. Each
            ' post captures its own ts object.
            _syncContext.Post(Sub(state) RaiseEvent TaskStatus(ts), Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Runs work on a pool thread as a task with a new id, which it returns at once. A failure is
    ''' logged and published as the task's last message.
    ''' </summary>
    Private Function RunTask(work As Action(Of String)) As String
        ' The id is returned before the work starts, so callers can match later TaskStatus events
        ' by TaskID.
        Dim taskId = Guid.NewGuid().ToString()
        Interlocked.Increment(_tasksRunning)
        ThreadPool.QueueUserWorkItem(Sub(state)
                                         Try
                                             work(taskId)
                                         Catch ex As Exception
                                             LogExceptionSilent(ex)
                                             ' A failure is reported at 100 percent, so listeners
                                             ' treat it as the end of the task.
                                             Progress(taskId, ex.Message, 100)
                                         Finally
                                             ' This is in Finally so the counter drops on both
                                             ' success and failure.
                                             Interlocked.Decrement(_tasksRunning)
                                         End Try
                                     End Sub)
        Return taskId
    End Function

    ''' <summary>
    ''' Brings each registered database to the schema, creating the tables it lacks.
    ''' </summary>
    Public Sub DatabasesUpgradeStart()
        RunTask(Sub(taskId)
                    Dim dbs = getRegisteredDBs()
                    For i = 0 To dbs.Count - 1
                        Progress(taskId, String.Format("{0}: Upgrading database...", dbs(i).DatabaseName), i * 100 \ dbs.Count)
                        Try
                            ' The lock is held for the whole database, so other users of DDXLOCK
                            ' wait until all its tables have been checked.
                            SyncLock DDXLOCK
                                Dim ddx = NewDDX(dbs(i))
                                For Each ddl In Schema
                                    ' The third word of each Schema entry is the table name, for
                                    ' example "STOCK_ITEM", so every entry must start with "CREATE
                                    ' TABLE name". Firebird stores unquoted names in upper case,
                                    ' so names in Schema must be upper case to be found.
                                    Dim table As New Dictionary(Of String, Object) From {{"name", ddl.Split(" "c)(2)}}
                                    If ddx.getSQLvalues("SELECT COUNT(*) AS N FROM RDB$RELATIONS WHERE RDB$RELATION_NAME = @name", table)(0)("N") = 0 Then
                                        ' Only missing tables are created. A table that already
                                        ' exists is left as it is, even if its Schema entry has
                                        ' changed.
                                        ddx.runSQL(ddl)
                                    End If
                                Next
                            End SyncLock
                        Catch ex As Exception
                            ' A failure is reported under the task's id with the current percent,
                            ' and the loop goes on to the next database.
                            LogExceptionSilent(ex, "upgrade", dbs(i).DatabaseName)
                            Progress(taskId, String.Format("{0}: {1}", dbs(i).DatabaseName, ex.Message), i * 100 \ dbs.Count)
                        End Try
                    Next
                    Progress(taskId, "Database upgrade done", 100)
                End Sub)
    End Sub

    ''' <summary>
    ''' Backs up the registered database with the request's ID into the request's location, else the
    ''' default one; the backup is written to the temp folder first.
    ''' </summary>
    Public Function BackupOneAsync(request As BackupOneRequest) As String
        Return RunTask(Sub(taskId)
                           Dim db = getRegisteredDBs().Find(Function(d) d.ID = request.Database.ID)
                           ' The exception is caught by RunTask, which logs it and publishes its
                           ' message at 100 percent.
                           If db Is Nothing Then Throw New Exception(String.Format("Unknown database {0}", request.Database.ID))
                           Dim name = _database_name_sanitize(db.DatabaseName)
                           ' The request is copied with the sanitized name. A null BackupLocation
                           ' falls back to the default location. The work file goes to the temp
                           ' folder and is named from the name and the current time as
                           ' yyyyMMdd_HHmmss.
                           Dim brq As New BackupOneRequest With {
                               .Database = New ServerDatabase With {.ID = db.ID, .DatabaseName = name, .DatabasePath = db.DatabasePath},
                               .BackupLocation = If(request.BackupLocation, BackendSettings.Backup.DefaultBackupLocation),
                               .BackupFilePath = IO.Path.Combine(IO.Path.GetTempPath(), String.Format("{0}_{1:yyyyMMdd_HHmmss}.bkp", name, Date.Now))}
                           ' This creates any missing parent folders and does nothing if the
                           ' folder already exists.
                           IO.Directory.CreateDirectory(brq.BackupLocation.Path)
                           Dim br As New BackupRestore(BackendSettings)
                           ' Progress from BackupRestore is forwarded under this task's id.
                           AddHandler br.BackupProgressEvent, Sub(msg, perc) Progress(taskId, msg, perc)
                           Dim workfile = br.BackupComplete(brq)
                           br.CopyBackup(workfile, brq)
                           ' The temp work file is deleted only after CopyBackup returns. If the
                           ' copy throws, the file stays in the temp folder.
                           My.Computer.FileSystem.DeleteFile(workfile)
                       End Sub)
    End Function

End Class
