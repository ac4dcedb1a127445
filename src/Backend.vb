' Runs the backend's servers around one BackendWorkClass instance, which is bound to the UI
' synchronization context when the host is constructed. Start builds the web service on top of the
' work class, a publisher on port 55501 and discovery on port 55502, starts the work class, then
' starts the three servers. StartAsync does the same on a thread-pool thread. Task-status events
' raised by the work class are relayed to subscribers through the publisher.
Imports System.Threading

Public Class Backend

  Private WithEvents _backend As New BackendWorkClass()
  Private _webservice As WebServiceServer
  Private _pubsub As ServerPublisher
  Private _serverdisc As ServerDiscovery

  Public Sub New()
    _backend.setUISyncContext()
  End Sub

  Friend Shared ReadOnly Property IsAdmin() As Boolean
    Get
      Dim identity As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
      Dim principal As System.Security.Principal.WindowsPrincipal = New System.Security.Principal.WindowsPrincipal(identity)
      Return principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
    End Get
  End Property

  Public Sub StartAsync()
    ThreadPool.QueueUserWorkItem(Sub() Start())
  End Sub

  Public Sub Start()
    _webservice = New WebServiceServer(_backend)
    _webservice.Init()
    _pubsub = New ServerPublisher(55501)
    _serverdisc = New ServerDiscovery(55502)
    ' Discovery is handed the web service before either of them is started.
    _serverdisc._wservice = _webservice

    _backend.Start()
    Dim hosturl As String
    ' Administrators listen on every host name through the wildcard prefix, while other users
    ' listen only on localhost, both on port 55503.
    If IsAdmin Then
      hosturl = String.Format("http://*:{0}/", 55503)
    Else
      hosturl = String.Format("http://localhost:{0}/", 55503)
    End If
    _webservice.Start(hosturl)
    _pubsub.Start()
    _serverdisc.Start()
    Console.WriteLine("STARTED")
  End Sub

  ''' <summary>
  ''' Stops the servers before shutting down the work class they use.
  ''' </summary>
  Public Sub [Stop]()
    _webservice.Stop()
    _pubsub.Stop()
    _serverdisc.Stop()

    _backend.Shutdown()
  End Sub

  Private Sub _backend_TaskStatus(ts As BackendServiceClient.ServerTaskProgress) Handles _backend.TaskStatus
    _pubsub.PublishTaskStatusEvent(ts)
  End Sub
End Class
