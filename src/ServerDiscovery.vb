Imports BackendServiceClient
Imports ZMQ
Imports ServiceStack.Text
Imports ServiceStack.Logging
Imports ServiceStack.Logging.Log4Net
Imports System.Net

Public Class ServerDiscovery
    ''' <summary>
    ''' Cleared by Stop; both the send loop and the restart path read it.
    ''' </summary>
    Dim _running As Boolean = True
    Dim tPubSub As Threading.Thread = Nothing
    ''' <summary>
    ''' Overwritten by the constructor.
    ''' </summary>
    Dim _port As String = "55502"
    ''' <summary>
    ''' Must be set before Start, since the discovery thread resolves ServerInfoService from its
    ''' container.
    ''' </summary>
    Public _wservice As WebServiceServer


    Public Sub New(port As String)

        _port = port

    End Sub
    Public Sub Start()

        tPubSub = New Threading.Thread(AddressOf RunDiscoveryServer)
        tPubSub.Start()
    End Sub
    ''' <summary>
    ''' Waits for the thread, which notices the cleared flag only after its current sleep of up to
    ''' about 1.5 seconds.
    ''' </summary>
    Public Sub [Stop]()
        Console.WriteLine("Stop Server Discovery")
        _running = False
        If tPubSub IsNot Nothing Then
            tPubSub.Join()
        End If
    End Sub


    Private Sub RunDiscoveryServer()
        Try
            Dim svcinfo As ServerInfoService = _wservice.Container.Resolve(Of ServerInfoService)()
            Using ctx = New Context(),
                  publisher = ctx.Socket(SocketType.PUB)
                publisher.Bind("tcp://127.0.0.1:5555")
                Dim hostEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName)
                'hostEntry.AddressList returns the list of IP Address, for the current PC.
                For Each IPaddr In hostEntry.AddressList
                    'If its Address family is not Internet then ignore it
                    If IPaddr.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                        Dim localaddress = String.Format("epgm://{0};{1}:{2}", IPaddr.ToString(), "224.0.0.235", _port)
                        publisher.Bind(localaddress)
                    End If
                Next
                While (_running)
                    ' Server info is read again on each pass, so changes show in the next
                    ' broadcast; each message is the topic frame then the JSV text of ServerInfo,
                    ' both in UTF-16.
                    Dim serverinfo_json = TypeSerializer.SerializeToString(Of ServerInfo)(CType(svcinfo.Get(Nothing), ServerInfo))
                    publisher.SendMore("sibackend-discovery", Text.Encoding.Unicode)
                    publisher.Send(serverinfo_json, Text.Encoding.Unicode)
                    ' Broadcasts about every 1.5 seconds.
                    Threading.Thread.Sleep(1500)
                End While
            End Using
        Catch ex As Exception
            ' The failure is logged and the server restarts after a pause, unless it is stopping.
            LogExceptionSilent(ex)
            Threading.Thread.Sleep(1000)
            ' Start makes a new thread and replaces tPubSub while this one ends, so Stop joins the
            ' newest thread.
            If _running Then Start()
        End Try


    End Sub


End Class
