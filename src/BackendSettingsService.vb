Imports ServiceStack.Service
Imports BackendServiceClient
Imports AppCore
Imports System.Net
Imports ServiceStack.ServiceInterface
Imports ServiceStack.Common.Web
Public Class BackendSettingsService
    Inherits RestServiceBase(Of ServerSettings)

    Property ServerOb As BackendWorkClass

    ''' <summary>
    ''' Builds a fresh ServerSettings from static paths and ServerOb's settings, ignoring the
    ''' request, so ServerOb must be set before any call.
    ''' </summary>
    Public Overrides Function OnGet(request As ServerSettings) As Object
        Dim s As New ServerSettings
        s.AppFolder = BackendSettings.AppPath
        s.DefaultDatabaseFolder = ServerOb.BackendSettings.DefaultDatabasePath
        s.FileFolder = BackendSettings.ServerFilePath
        Return s
    End Function


    ''' <summary>
    ''' Requests that reach Run instead of a verb handler get 405 Method Not Allowed.
    ''' </summary>
    Protected Overrides Function Run(request As ServerSettings) As Object
        Return New HttpResult(HttpStatusCode.MethodNotAllowed, "Huh?")
    End Function
End Class
