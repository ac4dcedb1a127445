Imports BackendServiceClient.RequestResponseObjects
Imports System.Collections.Concurrent

''' <summary>
''' GetItem moves an item from the ready queue to the in-progress list, and ItemProcessed removes it
''' again, so Count includes items that have been taken but not yet finished.
''' </summary>
Public Class MemoryWorkQueue


    Private _being_processed As New List(Of Queue)
    Private _readyto_process As New ConcurrentQueue(Of Queue)

    Private _lock As New Object


    Function GetItem(ByRef itm As Queue) As Boolean
        SyncLock _lock
            ' Dequeue and the move into the list happen together under the lock; if nothing is
            ' ready, itm comes back as Nothing.
            If _readyto_process.TryDequeue(itm) Then
                _being_processed.Add(itm)
                Return True
            End If
        End SyncLock
        Return False
    End Function
    Sub AddItem(itm As Queue)
        _readyto_process.Enqueue(itm)
    End Sub
    Sub ItemProcessed(itm As Queue)
        SyncLock _lock
            _being_processed.Remove(itm)
        End SyncLock
    End Sub

    Sub ItemSuccessfullyProcessed(itm As Queue)

        ' No separate success state is kept, so this does the same as ItemProcessed.
        ItemProcessed(itm)

    End Sub



    ReadOnly Property Count() As Integer
        Get
            Return _readyto_process.Count + _being_processed.Count
        End Get
    End Property
End Class
