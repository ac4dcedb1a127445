Imports BackendServiceClient
Imports ZMQ
Imports ServiceStack.Text
Imports ServiceStack.Logging
Imports ServiceStack.Logging.Log4Net

Public Class ServerPublisher
    Dim _running As Boolean = True
    Dim tPubSub As Threading.Thread = Nothing
    Dim _port As String = "55501"
    ''' <summary>
    ''' Hand-off between threads: PublishTaskStatusEvent enqueues from any caller and only the
    ''' publisher thread dequeues, so the queue needs no further locking.
    ''' </summary>
    Dim _q As Concurrent.ConcurrentQueue(Of ServerTaskProgress) = New Concurrent.ConcurrentQueue(Of ServerTaskProgress)
    Public Sub New(port As String)

        _port = port

    End Sub
    Public Sub Start()

        tPubSub = New Threading.Thread(AddressOf RunPubSubServer)
        tPubSub.Start()
    End Sub
    Public Sub [Stop]()
        Console.WriteLine("Stop Pub/Sub")
        ' Events still in the queue when the loop ends are not sent.
        _running = False
        If tPubSub IsNot Nothing Then
            tPubSub.Join()
        End If
    End Sub


    ''' <summary>
    ''' Returns at once; the event is sent later by the publisher thread, and events queued before
    ''' Start or during a restart wait in the queue.
    ''' </summary>
    Sub PublishTaskStatusEvent(st As ServerTaskProgress)
        _q.Enqueue(st)
    End Sub

    Private Sub RunPubSubServer()
        Try

            Using ctx = New Context(),
                  publisher = ctx.Socket(SocketType.PUB)
                ' Binds on every interface at the configured port.
                publisher.Bind(String.Format("tcp://*:{0}", _port))
                Dim taskprogress_json As String
                Dim st As ServerTaskProgress = Nothing
                While (_running)
                    ' Each event goes out as two frames: the servertaskprogress topic, then the
                    ' JSV text of the event, both in UTF-16.
                    If _q.TryDequeue(st) Then
                        publisher.SendMore("servertaskprogress", Text.Encoding.Unicode)
                        taskprogress_json = TypeSerializer.SerializeToString(Of ServerTaskProgress)(st)
                        publisher.Send(taskprogress_json, Text.Encoding.Unicode)
                    Else
                        ' The short sleep keeps an empty queue from spinning a core, at the cost
                        ' of up to about 5 ms delay.
                        Threading.Thread.Sleep(5)
                    End If
                End While
            End Using
        Catch ex As Exception
            ' The failure is logged and the server restarts after a pause, unless it is stopping.
            LogExceptionSilent(ex)
            Threading.Thread.Sleep(1000)
            If _running Then Start()
        End Try

    End Sub

End Class
