' Backs up Firebird databases through the Firebird service API, optionally compresses the result
' with 7-Zip, and keeps a rolling set of backup files for each database. BackupComplete calls
' Backup, which runs _BackupDatabase and then RollingBackupMaintenance. If compression is
' requested, BackupComplete then archives the flat file and deletes it. CopyBackup separately
' places a result in the backup location as a "_Latest" file and, unless only the newest is kept,
' as a named copy. Progress goes out through BackupProgressEvent. The compression handlers read
' the database name that _BackupDatabase last stored.
Option Explicit On

Imports FirebirdSql.Data.Services
Imports System.IO
Imports System.Threading
Imports BackendServiceClient
Imports FirebirdSql.Data.FirebirdClient
Imports SevenZip

''' <summary>
''' Exception type that adds no members, so callers can tell it apart only by its type.
''' </summary>
Public Class TaskCancelled
    Inherits Exception
End Class


Public Class BackupRestore

    ''' <summary>
    ''' Supplies the Firebird server host and port and the number of rolling backups to keep.
    ''' </summary>
    Private _settings As BackendSettings


    Sub New(beset As BackendSettings)
        Me._settings = beset
    End Sub

    Public Event BackupProgressEvent(msg As String, perc As Integer)
    ''' <summary>
    ''' Set by _BackupDatabase and read by the compression progress handlers, so their messages show
    ''' the database backed up most recently.
    ''' </summary>
    Private _currentDatabaseInBackup As String

    ''' <summary>
    ''' Credentials come from application settings and the server from backend settings. Pooling is
    ''' off, so closing a connection releases the database file instead of leaving it held in a
    ''' pool.
    ''' </summary>
    Private Function connectionStringBuilderForDatabase(database As ServerDatabase) As FbConnectionStringBuilder
        Dim csb As New FbConnectionStringBuilder

        '' setup the csb for this database
        csb.Database = database.DatabasePath
        csb.UserID = My.Settings.FirebirdUser
        csb.Password = My.Settings.FirebirdPassword
        csb.DataSource = Me._settings.ServerInfo.server_firebird
        csb.Port = Me._settings.ServerInfo.server_firebird_port
        csb.Pooling = False

        Return csb
    End Function

    ''' <summary>
    ''' Writes a Firebird backup of the requested database to brq.BackupFilePath and returns that
    ''' path. The call blocks until the backup finishes.
    ''' </summary>
    Private Function _BackupDatabase(brq As BackupOneRequest) As String
        Dim backupFileName As String
        Dim database As ServerDatabase
        Dim csbstring As String

        database = brq.Database
        Me._currentDatabaseInBackup = database.DatabaseName

        backupFileName = brq.BackupFilePath

        ' Without images, the live file is left untouched: the copy is emptied of document images
        ' and backed up instead.
        If brq.BackupLocation.WithImages Then
            csbstring = Me.connectionStringBuilderForDatabase(database).ToString
        Else
            ' make a temp copy of db so we can del c_docimage
            Dim dbnoimg As String = My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.SpecialDirectories.Temp, "dbnoimg.fdb")
            If My.Computer.FileSystem.FileExists(dbnoimg) Then My.Computer.FileSystem.DeleteFile(dbnoimg)
            My.Computer.FileSystem.CopyFile(database.DatabasePath, dbnoimg)
            ' The path is switched before either connection string is built, so both the DELETE
            ' and the backup run against the temp copy.
            database.DatabasePath = dbnoimg
            Dim dd As New directdata.DirectDataContext(Me.connectionStringBuilderForDatabase(database).ToString)
            csbstring = Me.connectionStringBuilderForDatabase(database).ToString

            dd.runSQL("DELETE FROM C_DOCUMENT_IMAGE")
        End If

        Dim backup As New FbBackup
        backup.BackupFiles.Add(New FbBackupFile(backupFileName))
        backup.ConnectionString = csbstring
        ' Limbo transactions are ignored, and the backup is written with its data expanded rather
        ' than compressed.
        backup.Options = FbBackupFlags.IgnoreLimbo Or
            FbBackupFlags.Expand


        backup.Verbose = True
        AddHandler backup.ServiceOutput, Sub(sender, e)
                                         End Sub

        RaiseEvent BackupProgressEvent(String.Format("{0}: Creating Database Backup...", database.DatabaseName), 0)

        backup.Execute()


        Return backupFileName
    End Function

    Public Function CompressBackup(bkpfn As String, database As ServerDatabase)


        RaiseEvent BackupProgressEvent(String.Format("{0}: Compressing...", database.DatabaseName), 0)

        '' SEVENZIP HERE
        Dim sevenzipPath As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "7za.dll")
        Dim outfn As String = bkpfn & ".7z"
        Dim archivefn As String = outfn.Replace("/", "\")
        bkpfn = bkpfn.Replace("/", "\")

        ' The native library path must be set before the compressor is created.
        SevenZipBase.SetLibraryPath(sevenzipPath)

        ' CREATE YOUR COMPRESSOR INSTANCE
        Dim zipper As New SevenZipCompressor
        zipper.CompressionLevel = CompressionLevel.Fast
        zipper.CompressionMethod = CompressionMethod.Lzma
        ' Leaving FastCompression False keeps the Compressing and file events firing, and those
        ' events drive the progress reports.
        zipper.FastCompression = False

        AddHandler zipper.Compressing, AddressOf CompressEventHandler
        AddHandler zipper.FileCompressionStarted, AddressOf FileCompressStartEventHandler
        AddHandler zipper.FileCompressionFinished, Sub(sender, e) RaiseEvent BackupProgressEvent(String.Format("{0}: Compression Completed", database.DatabaseName), 100)


        ' NOW COMPRESS THE FLAT FILE
        Dim filenames As New List(Of String)
        filenames.Add(bkpfn)

        zipper.CompressFiles(archivefn, filenames.ToArray)

        Return archivefn

    End Function


    Public Sub DeleteUneededBackupVersion(bkpfn As String)
        My.Computer.FileSystem.DeleteFile(bkpfn)
    End Sub

    Private Sub CompressEventHandler(sender As Object, e As ProgressEventArgs)
        ' Arguments are swapped against their placeholders. For example, database "sales" at 42
        ' reports "sales: Compressing...42%".
        RaiseEvent BackupProgressEvent(String.Format("{1}: Compressing...{0}%", e.PercentDone, Me._currentDatabaseInBackup), e.PercentDone)
    End Sub

    Private Sub FileCompressStartEventHandler(sender As Object, e As FileNameEventArgs)
        RaiseEvent BackupProgressEvent(String.Format("{1}: Compressing...{0}%", e.PercentDone, Me._currentDatabaseInBackup), e.PercentDone)
    End Sub

    ''' <summary>
    ''' do entire backup procedure
    ''' </summary>
    ''' <param name="brq"></param>
    ''' <returns>Backup location (compressed)</returns>
    ''' <remarks></remarks>
    Public Function BackupComplete(brq As BackupOneRequest) As String

        ' The flat backup is made first, and rolling maintenance runs on it before any
        ' compression. The flat file is deleted only after the archive exists.
        Dim backupFname = Me.Backup(brq)

        If brq.BackupLocation.Compress Then
            Dim compressedBackupFname = CompressBackup(backupFname, brq.Database)
            DeleteUneededBackupVersion(backupFname)
            backupFname = compressedBackupFname
        End If

        Return backupFname

    End Function

    ''' <summary>
    ''' Creates database backup and named rolling backup file
    ''' </summary>
    ''' <param name="brq"></param>
    ''' <returns>Last named backup file name</returns>
    ''' <remarks></remarks>
    Public Function Backup(brq As BackupOneRequest) As String

        Dim database As ServerDatabase
        database = brq.Database

        Dim backupFname = _BackupDatabase(brq)

        RaiseEvent BackupProgressEvent(String.Format("Rolling backup maintenance: {0}", database.DatabaseName), 99)
        RollingBackupMaintenance(brq)
        RaiseEvent BackupProgressEvent(String.Format("Backup Done for {0}", database.DatabaseName), 100)

        Return backupFname
    End Function

    ''' <summary>
    ''' this copies backup to named backup file destination and maintains roling backups in same location 
    ''' </summary>
    ''' <param name="source">File path of source (which can be flat or _latest file</param>
    ''' <param name="brq">Request object</param>
    ''' <remarks></remarks>
    Public Sub CopyBackup(source As String, brq As BackupOneRequest)
        RaiseEvent BackupProgressEvent(String.Format("Copying to {0}", brq.BackupLocation.Path), 98)

        Dim backupFilename As String = Path.GetFileName(source)
        ' The extension starts at the first dot. For example, "sales_a.bkp.7z" gives "bkp.7z", so
        ' the latest file is "sales_Latest.bkp.7z". A name with no dot is used whole as its
        ' extension.
        Dim extension As String = backupFilename.Substring(backupFilename.IndexOf(".") + 1)

        '''' copy the source file to _LATEST target

        Dim latestfn As String = String.Format("{0}_Latest.{1}", brq.Database.DatabaseName, extension)
        Dim latestTarget As String = Path.Combine(brq.BackupLocation.Path, latestfn)

        Try
            ' Overwrites the previous latest copy. A failure is reported, followed by a
            ' five-second pause, and the method continues.
            My.Computer.FileSystem.CopyFile(source, latestTarget, True)
        Catch ex As Exception
            RaiseEvent BackupProgressEvent(String.Format("Could not copy to {0} because {1}", latestTarget, ex.Message), 98)
            Thread.Sleep(5000)
        End Try


        If brq.BackupLocation.NewestOnly Then

        Else

            Dim target As String = Path.Combine(brq.BackupLocation.Path, backupFilename)
            Try
                ' The named copy is taken from the _Latest file and does not overwrite, so an
                ' existing file of that name ends up in the catch.
                My.Computer.FileSystem.CopyFile(latestTarget, target)
            Catch ex As Exception
                RaiseEvent BackupProgressEvent(String.Format("Could not copy to {0} because {1}", target, ex.Message), 98)
                Thread.Sleep(5000)
            End Try

            RaiseEvent BackupProgressEvent(String.Format("Rolling backup maintenance: {0}", brq.Database.DatabaseName), 99)
            ' delete oldest files in rolling after copy so that there will be room for the copy

            Try
                RollingBackupMaintenance(brq)
            Catch ex As Exception
                RaiseEvent BackupProgressEvent(String.Format("Could not copy to {0} because {1}", target, ex.Message), 98)
                Thread.Sleep(5000)
            End Try

        End If
    End Sub


    Private Sub RollingBackupMaintenance(brq As BackupOneRequest)
        Dim database = brq.Database
        Dim f As String

        Dim dbname = database.DatabaseName.ToLowerInvariant.Trim

        Dim rotatingBackupList As New List(Of FileInfo)
        Dim rotatingBackupListOrdered As New List(Of FileInfo)

        ' GetFiles returns full paths, so the Contains checks look at the directory part as well
        ' as the file name.
        For Each f In My.Computer.FileSystem.GetFiles(brq.BackupLocation.Path)

            ' only consider backup files that are not pre-restore or latest copies
            If (Path.GetExtension(f) = ".7z" Or Path.GetExtension(f) = ".bkp") AndAlso Not f.Contains("_beforeRestore_") AndAlso Not f.Contains("_Latest") Then

                Dim filename As String = Path.GetFileName(f).ToLowerInvariant.Trim
                ' The name before the date and time must be this database's whole name, so a
                ' database whose name begins with this one's name keeps its files.
                If _databasename_from_backup_filename(filename) = dbname Then

                    rotatingBackupList.Add(My.Computer.FileSystem.GetFileInfo(f))
                End If
            End If


        Next


        ' Newest first by creation time, so the oldest files come last and are the ones removed.
        rotatingBackupListOrdered = (From u In rotatingBackupList Order By u.CreationTime Descending Select u).ToList


        For Each rm In rotatingBackupListOrdered
            ' Indexes 0 through backups2keep survive, so backups2keep + 1 files remain. For
            ' example, with backups2keep = 3 and six files, the ones at indexes 4 and 5 are
            ' deleted.
            If rotatingBackupListOrdered.IndexOf(rm) > Me._settings.Backup.backups2keep Then
                Try
                    My.Computer.FileSystem.DeleteFile(rm.FullName)
                Catch ex As Exception
                    RaiseEvent BackupProgressEvent(String.Format("Could not delete old rolling backup file {0} because {1}", rm.FullName, ex.Message), 0)
                    Thread.Sleep(5000)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only the final extension is removed. With one underscore, the last segment is dropped; with
    ''' two or more, the last two are dropped; with none, the name stays as it is. For example,
    ''' "my_db_a_b.bkp" gives "my_db" before sanitizing.
    ''' </summary>
    Public Shared Function _databasename_from_backup_filename(fn As String) As String
        fn = Path.GetFileNameWithoutExtension(fn)
        Select Case fn.Split("_").Length - 1
            Case 1
                fn = fn.Substring(0, fn.LastIndexOf("_"))
            Case Is >= 2
                fn = fn.Substring(0, fn.LastIndexOf("_"))
                fn = fn.Substring(0, fn.LastIndexOf("_"))
        End Select
        fn = BackendWorkClass._database_name_sanitize(fn)

        Return fn

    End Function

    ''' <summary>
    ''' Raises BackupProgressEvent with the given message and percentage.
    ''' </summary>
    Private Sub Progress(msg As String, perc As Integer)
        RaiseEvent BackupProgressEvent(msg, perc)
    End Sub
End Class
