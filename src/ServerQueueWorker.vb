Imports directdata
Imports log4net
Imports System.Collections.Concurrent

''' <summary>
''' Works like MemoryWorkQueue but mirrors every item in the database: saved rows are loaded at
''' construction, AddItem saves a row before queueing, and ItemProcessed deletes it.
''' </summary>
Public Class DatabaseBackedQueue
    Private _being_processed As New List(Of directdata.App.Core_Queue)
    Private _readyto_process As New ConcurrentQueue(Of directdata.App.Core_Queue)
    Private _db As BackendServiceClient.ServerDatabase
    Private _srv As BackendServiceClient.ServerInfo
    Sub New(srv As BackendServiceClient.ServerInfo, db As BackendServiceClient.ServerDatabase)
        _db = db
        _srv = srv
        Try
            ' A load failure is only logged, so the queue starts empty instead of failing
            ' construction.
            ReadFromDB()
        Catch ex As Exception
            LogExceptionSilent(ex)
        End Try
    End Sub

    Function GetItem(ByRef itm As directdata.App.Core_Queue) As Boolean
        SyncLock _being_processed
            If _readyto_process.TryDequeue(itm) Then
                _being_processed.Add(itm)
                Return True
            End If
        End SyncLock
        Return False
    End Function

    Private Function NewDDX() As directdata.DirectDataContext
        ' Each call opens a new context on a non-pooled connection.
        Return New directdata.DirectDataContext(New AppCore.AppClass(_srv, _db).getFirebirdConnectionStringNotPooled)
    End Function
    Sub AddItem(itm As directdata.App.Core_Queue)
        Try

            Dim myDDX = NewDDX()
            myDDX.BeginSave(False, False)
            myDDX.Save(itm, False)
            myDDX.EndSave(False)
        Catch ex As Exception
            AppCore.Utils.LogExceptionSilent(ex, "", "", itm.Database, Nothing)
        End Try
        ' Runs even when the save failed, so the item is still processed in memory but has no row
        ' to reload after a restart.
        _readyto_process.Enqueue(itm)
    End Sub
    Sub ItemProcessed(itm As directdata.App.Core_Queue)

        Dim myDDX = NewDDX()
        myDDX.BeginSave(False, False)
        ' The row is deleted before the list entry is removed, so if the delete throws, the item
        ' stays listed as in progress.
        myDDX.Delete(itm)
        myDDX.EndSave(False)
        SyncLock _being_processed
            _being_processed.Remove(itm)
        End SyncLock
    End Sub
    Private Sub ReadFromDB()
        Dim myDDX = NewDDX()
        Dim query As New directdata.DirectDataQuery(Of directdata.App.Core_Queue)(myDDX)
        query.Run()

        For Each queued In query.List
            _readyto_process.Enqueue(queued)
        Next
    End Sub

End Class

''' <summary>
''' A single background thread drains an in-memory queue and gives each item to every worker whose
''' QueueName matches its queue_name, ignoring case and outer spaces; failed items are re-queued a
''' limited number of times.
''' </summary>
Public Class ServerQueueWorker
    Implements directdata.App.IQueueBackend

    ''' <summary>
    ''' Once cancelled, Run leaves its loop at the next check.
    ''' </summary>
    Public cts As New Threading.CancellationTokenSource()

    Private _workers As List(Of directdata.IQueueWorker)

    Private _queue As MemoryWorkQueue

    Public Sub New(be As BackendWorkClass)
        _be = be
        _workers = New List(Of directdata.IQueueWorker)
        ' Only the stock level worker is registered; an item whose queue name matches no worker is
        ' treated as processed and dropped.
        _workers.Add(New directdata.QWStockLevelUpdate)

        _queue = New MemoryWorkQueue
    End Sub

    Private _running As Boolean = False

    Private _be As BackendWorkClass


    Public ReadOnly Property Count() As Integer Implements directdata.App.IQueueBackend.Count
        Get
            Return _queue.Count
        End Get
    End Property

    Public Sub StopRunning() Implements directdata.App.IQueueBackend.StopRunning

        cts.Cancel()
    End Sub

    Sub Add(qi As BackendServiceClient.RequestResponseObjects.Queue) Implements directdata.App.IQueueBackend.Add
        _queue.AddItem(qi)

        ' The flag is set before the thread starts, so an Add right after this one does not start
        ' a second thread; Run clears it again on exit.
        If _running = False Then
            _running = True
            RunAsync()
        End If
    End Sub
    Private Sub Run()
        Try
            Dim log = log4net.LogManager.GetLogger("root")
            _running = True
            Dim tries = New Dictionary(Of BackendServiceClient.RequestResponseObjects.Queue, Integer)
            While Not cts.IsCancellationRequested
                Dim itm As BackendServiceClient.RequestResponseObjects.Queue = Nothing
                If _queue.GetItem(itm) Then

                    Dim itm_processed As Boolean = True
                    For Each wkr In _workers

                        If (wkr.QueueName.ToLowerInvariant.Trim = itm.queue_name.ToLowerInvariant.Trim) Then

                            ' DDXLOCK is held across StartUp, the work and ShutDown, so any code
                            ' taking the same lock cannot interleave with this switch of database.
                            SyncLock BackendWorkClass.DDXLOCK
                                Try
                                    log.Info(String.Format("QW:{0}:{1}:{2}:{3}", itm.queue_name, itm.qkey, itm.qvalue, itm.database.DatabaseName))
                                    directdata.Main.StartUp(_be.Server, itm.database)
                                    Dim ddx = directdata.Main.newDirectDataContext
                                    Try
                                        ' The worker gets a fresh Core_Queue holding only name,
                                        ' key and value, not the queued object itself.
                                        Dim qitm = New directdata.App.Core_Queue

                                        qitm.queue_name = itm.queue_name
                                        qitm.qkey = itm.qkey
                                        qitm.qvalue = itm.qvalue

                                        ' Work runs between BeginSave and EndSave; any exception
                                        ' triggers a rollback attempt and marks the item failed.
                                        ddx.BeginSave(True, False)
                                        wkr.Work(ddx, qitm)
                                        ddx.EndSave(True)
                                        ddx.Shutdown()

                                    Catch ex As Exception
                                        Try
                                            ddx.RollbackTransaction()
                                        Catch rollbackEx As Exception
                                            LogExceptionSilent(rollbackEx, "bequeue-" & itm.queue_name, itm.database.DatabaseName)
                                        End Try
                                        itm_processed = False
                                        LogExceptionSilent(ex, "bequeue-" & itm.queue_name, itm.database.DatabaseName)
                                    End Try
                                Catch ex As Exception
                                    itm_processed = False
                                    LogExceptionSilent(ex, "bequeue-" & itm.queue_name, itm.database.DatabaseName)
                                Finally
                                    ' Runs after every matching worker, whether it succeeded or
                                    ' failed.
                                    directdata.Main.ShutDown()
                                End Try
                            End SyncLock
                        End If
                    Next

                    If itm_processed Then
                        _queue.ItemSuccessfullyProcessed(itm)
                    Else

                        ' Tries are counted per item object, and the same object is re-queued, so
                        ' the count builds up: failures at counts 0 to 3 re-queue it, and at count
                        ' 4 it is dropped, giving five attempts in all.
                        If tries.ContainsKey(itm) = False Then
                            tries(itm) = 0
                        End If
                        _queue.ItemProcessed(itm)
                        If (tries(itm) <= 3) Then
                            _queue.AddItem(itm)
                            tries(itm) += 1
                        Else
                            tries.Remove(itm)
                        End If
                        ' Pauses after a failure before the next item, including before a retry of
                        ' the same one.
                        Threading.Thread.Sleep(500)

                    End If
                Else
                    ' With nothing queued the loop waits 100 ms here plus 100 ms below, 200 ms per
                    ' empty pass.
                    Threading.Thread.Sleep(100)

                End If
                Threading.Thread.Sleep(100)
            End While

        Catch ex As Exception
            LogExceptionSilent(ex)
        Finally
            ' Cleared on any exit, so the next Add starts a new thread.
            _running = False
        End Try

    End Sub
    Public Sub RunAsync()
        Dim t As New Threading.Thread(AddressOf Run)
        ' A background thread does not keep the process alive at shutdown.
        t.IsBackground = True
        t.Name = "Si-QBGWorkerBackend"
        t.Start()
    End Sub

End Class
