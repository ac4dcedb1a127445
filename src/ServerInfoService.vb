Imports ServiceStack.Service
Imports BackendServiceClient
Imports AppCore
Imports System.Net
Imports ServiceStack.ServiceInterface
Imports ServiceStack.Common.Web
Imports directdata

Public Class ServerInfoService
    Inherits RestServiceBase(Of ServerInfo)

    Property ServerOb As BackendWorkClass

    Public Overrides Function OnGet(request As ServerInfo) As Object
        ' Returns the ServerInfo from backend settings; ServerDiscovery calls this with Nothing to
        ' build each broadcast.
        Return ServerOb.BackendSettings.ServerInfo
    End Function

    Protected Overrides Function Run(request As ServerInfo) As Object
        ' Requests that reach Run instead of a verb handler get 405.
        Return New HttpResult(HttpStatusCode.MethodNotAllowed, "Huh?")
    End Function
End Class
