' Stand-in for ServiceStack v3 (not served; its later versions differ and have a quota): services
' (ServiceBase, RestServiceBase), HttpResult, a Funq container that autowires public properties,
' logging handed to log4net, and an app host over HttpListener with routes. JSON goes through the
' served ServiceStack.Text.
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports ServiceStack.Common.Web
Imports ServiceStack.Logging
Imports ServiceStack.ServiceInterface
Imports ServiceStack.Text

Namespace ServiceStack.Common.Web
    Public Class HttpResult
        Public Property StatusCode As HttpStatusCode
        Public Property StatusDescription As String

        Public Sub New(statusCode As HttpStatusCode, statusDescription As String)
            Me.StatusCode = statusCode
            Me.StatusDescription = statusDescription
        End Sub
    End Class
End Namespace

Namespace ServiceStack.ServiceInterface
    Public Class RequestContext
        Public Property AbsoluteUri As String
    End Class

    Friend Interface IService
        Function Execute(verb As String, request As Object) As Object
    End Interface

    Public MustInherit Class ServiceBase(Of TRequest)
        Implements IService

        Public Property RequestContext As RequestContext

        Protected MustOverride Function Run(request As TRequest) As Object

        Friend Overridable Function Execute(verb As String, request As Object) As Object Implements IService.Execute
            Return Run(request)
        End Function
    End Class

    ' Each verb goes to its OnGet, OnPut, OnPost or OnDelete; those a service leaves alone go to Run.
    Public MustInherit Class RestServiceBase(Of TRequest)
        Inherits ServiceBase(Of TRequest)

        Protected Overrides Function Run(request As TRequest) As Object
            Return New HttpResult(HttpStatusCode.MethodNotAllowed, "Method not allowed")
        End Function

        Public Overridable Function OnGet(request As TRequest) As Object
            Return Run(request)
        End Function

        Public Overridable Function OnPut(request As TRequest) As Object
            Return Run(request)
        End Function

        Public Overridable Function OnPost(request As TRequest) As Object
            Return Run(request)
        End Function

        Public Overridable Function OnDelete(request As TRequest) As Object
            Return Run(request)
        End Function

        Public Function [Get](request As TRequest) As Object
            Return OnGet(request)
        End Function

        Friend Overrides Function Execute(verb As String, request As Object) As Object
            Select Case verb
                Case "GET" : Return OnGet(request)
                Case "PUT" : Return OnPut(request)
                Case "POST" : Return OnPost(request)
                Case "DELETE" : Return OnDelete(request)
            End Select
            Return Run(request)
        End Function
    End Class
End Namespace

Namespace Funq
    Public Class Container
        Private ReadOnly _instances As New Dictionary(Of Type, Object)

        Public Sub Register(Of T)(instance As T)
            _instances(GetType(T)) = instance
        End Sub

        Public Function Resolve(Of T)() As T
            Return Resolve(GetType(T))
        End Function

        ' A type not registered is made anew, with each public property of a registered type set.
        Friend Function Resolve(type As Type) As Object
            Dim o As Object = Nothing
            If _instances.TryGetValue(type, o) Then Return o
            ' Funq's own Resolve throws a ResolutionException for a type that is not registered;
            ' this stub creates a new instance instead.
            o = Activator.CreateInstance(type)
            For Each p In type.GetProperties().Where(Function(x) x.CanWrite AndAlso _instances.ContainsKey(x.PropertyType))
                p.SetValue(o, _instances(p.PropertyType))
            Next
            Return o
        End Function
    End Class
End Namespace

Namespace ServiceStack.Logging
    Public Interface ILog
        Sub [Error](message As Object, exception As Exception)
    End Interface

    Public Interface ILogFactory
        Function GetLogger(type As Type) As ILog
    End Interface

    Public Class LogManager
        Public Shared Property LogFactory As ILogFactory = New Log4Net.Log4NetFactory(False)

        Public Shared Function GetLogger(type As Type) As ILog
            Return LogFactory.GetLogger(type)
        End Function
    End Class
End Namespace

Namespace ServiceStack.Logging.Log4Net
    Public Class Log4NetFactory
        Implements ILogFactory

        Public Sub New(configureLog4Net As Boolean)
            If configureLog4Net Then Global.log4net.Config.XmlConfigurator.Configure()
        End Sub

        Public Function GetLogger(type As Type) As ILog Implements ILogFactory.GetLogger
            Return New Log4NetLogger(Global.log4net.LogManager.GetLogger(type))
        End Function
    End Class

    Friend Class Log4NetLogger
        Implements ILog
        Private ReadOnly _log As Global.log4net.ILog

        Public Sub New(log As Global.log4net.ILog)
            _log = log
        End Sub

        Public Sub [Error](message As Object, exception As Exception) Implements ILog.Error
            _log.Error(message, exception)
        End Sub
    End Class
End Namespace

Namespace ServiceStack.WebHost.Endpoints
    Public Class ServiceRoutes
        Friend ReadOnly Paths As New List(Of KeyValuePair(Of String(), Type))

        Public Sub Add(Of TRequest)(restPath As String)
            Paths.Add(New KeyValuePair(Of String(), Type)(restPath.Trim("/"c).Split("/"c), GetType(TRequest)))
        End Sub
    End Class

    ' Finds the services (request type to service) in the given assemblies; a request reaches the
    ' service of the first route that its path fits, with the JSON body and the path and query
    ' values set on the request object.
    Public MustInherit Class AppHostHttpListenerBase
        Public ReadOnly Property Container As New Funq.Container
        Public ReadOnly Property Routes As New ServiceRoutes
        Private ReadOnly _services As New Dictionary(Of Type, Type)
        Private ReadOnly _log As ILog = LogManager.GetLogger(GetType(AppHostHttpListenerBase))
        Private _listener As HttpListener

        Protected Sub New(serviceName As String, ParamArray assemblies As Assembly())
            For Each t In assemblies.SelectMany(Function(a) a.GetTypes()).Where(Function(x) Not x.IsAbstract)
                Dim b = t.BaseType
                While b IsNot Nothing
                    If b.IsGenericType AndAlso b.GetGenericTypeDefinition() Is GetType(ServiceBase(Of )) Then _services(b.GetGenericArguments()(0)) = t
                    b = b.BaseType
                End While
            Next
        End Sub

        Public MustOverride Sub Configure(container As Funq.Container)

        Public Sub Init()
            Configure(Container)
        End Sub

        Public Sub Start(urlBase As String)
            _listener = New HttpListener()
            _listener.Prefixes.Add(urlBase)
            _listener.Start()
            Dim t As New Thread(Sub()
                                    While _listener.IsListening
                                        Try
                                            Dim ctx = _listener.GetContext()
                                            ThreadPool.QueueUserWorkItem(Sub() Handle(ctx))
                                        Catch ex As HttpListenerException
                                            Exit While ' closed by Stop
                                        End Try
                                    End While
                                End Sub)
            t.IsBackground = True
            t.Start()
        End Sub

        Public Sub [Stop]()
            _listener.Close()
        End Sub

        Private Sub Handle(ctx As HttpListenerContext)
            Dim body As String
            Try
                Dim result = Process(ctx.Request)
                Dim hr = TryCast(result, HttpResult)
                If hr IsNot Nothing Then
                    ctx.Response.StatusCode = hr.StatusCode
                    body = hr.StatusDescription
                Else
                    ctx.Response.ContentType = "application/json"
                    body = If(result Is Nothing, "", JsonSerializer.SerializeToString(result, result.GetType()))
                End If
            Catch ex As Exception
                _log.Error(ex.Message, ex)
                ctx.Response.StatusCode = HttpStatusCode.InternalServerError
                body = ex.Message
            End Try
            Dim bytes = System.Text.Encoding.UTF8.GetBytes(body)
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        End Sub

        Private Function Process(req As HttpListenerRequest) As Object
            Dim segments = req.Url.AbsolutePath.Trim("/"c).Split("/"c)
            For Each route In Routes.Paths
                Dim key = route.Key
                If key.Length <> segments.Length OrElse Enumerable.Range(0, key.Length).Any(Function(i) Not key(i).StartsWith("{") AndAlso
                        Not String.Equals(key(i), segments(i), StringComparison.OrdinalIgnoreCase)) Then Continue For
                Dim values = req.QueryString.AllKeys.Where(Function(k) k IsNot Nothing).ToDictionary(Function(k) k, Function(k) req.QueryString(k))
                For i = 0 To key.Length - 1
                    If key(i).StartsWith("{") Then values(key(i).Trim("{"c, "}"c)) = Uri.UnescapeDataString(segments(i))
                Next

                Dim json = New StreamReader(req.InputStream).ReadToEnd()
                Dim request = If(json.Trim().Length > 0, JsonSerializer.DeserializeFromString(json, route.Value), Activator.CreateInstance(route.Value))
                For Each v In values
                    Dim p = route.Value.GetProperty(v.Key, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                    If p IsNot Nothing Then p.SetValue(request, TypeSerializer.DeserializeFromString(v.Value, p.PropertyType))
                Next
                Dim service = Container.Resolve(_services(route.Value))
                service.RequestContext = New RequestContext With {.AbsoluteUri = req.Url.AbsoluteUri}
                Return CType(service, IService).Execute(req.HttpMethod, request)
            Next
            Return New HttpResult(HttpStatusCode.NotFound, "No route for " & req.Url.AbsolutePath)
        End Function
    End Class
End Namespace
