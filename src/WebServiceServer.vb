Imports BackendServiceClient
Imports ServiceStack.WebHost.Endpoints

''' <summary>
''' The REST API: the services of this program, each given the BackendWorkClass as ServerOb.
''' </summary>
Public Class WebServiceServer
    Inherits AppHostHttpListenerBase

    ''' <summary>
    ''' This is the single backend instance that Configure registers for every service.
    ''' </summary>
    Private ReadOnly _backend As BackendWorkClass

    Public Sub New(backend As BackendWorkClass)
        ' The assembly is scanned for service classes, whose request types are then bound to the
        ' routes below.
        MyBase.New("sibackend", GetType(WebServiceServer).Assembly)
        _backend = backend
    End Sub

    Public Overrides Sub Configure(container As Funq.Container)
        ' Registering under the type BackendWorkClass lets the container give this one instance to
        ' each service with a property of that type.
        container.Register(_backend)
        Routes.Add(Of Hello)("/hello/{Name}")
        Routes.Add(Of ServerInfo)("/serverinfo")
        Routes.Add(Of ServerSettings)("/settings")
        Routes.Add(Of ServerBackupSettings)("/backupsettings")
        Routes.Add(Of ServerDatabase)("/databases")
        ' This is the same request type as /databases. The {ID} segment fills the request's ID
        ' property.
        Routes.Add(Of ServerDatabase)("/databases/{ID}")
        Routes.Add(Of BackupOneRequest)("/backup")
        Routes.Add(Of ServerLicense)("/license")
        Routes.Add(Of BuyNow_Request)("/license/buynow")
        Routes.Add(Of LicenseRetailRegisterService_Request)("/license/retail_register")
        Routes.Add(Of GenericResponse)("/license/renewviainternet")
        Routes.Add(Of ProgramUpdateRequest)("/update")
        ' The {fn} segment fills ProgramUpdateRequest.fn. The route without it leaves fn empty
        ' unless it comes in the body or the query string.
        Routes.Add(Of ProgramUpdateRequest)("/update/{fn}")
        Routes.Add(Of query_request)("/query")
        Routes.Add(Of RequestResponseObjects.Queue)("/queue")
    End Sub

End Class
