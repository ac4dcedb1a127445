Imports ServiceStack.Service
Imports BackendServiceClient
Imports AppCore
Imports System.Net
Imports ServiceStack.ServiceInterface
Imports ServiceStack.Common.Web
Public Class BackupSettingService
    Inherits RestServiceBase(Of ServerBackupSettings)

    Property ServerOb As BackendWorkClass
    Public Overrides Function OnGet(request As ServerBackupSettings) As Object
        ' Returns the backup section of the server settings held by ServerOb.
        Return ServerOb.BackendSettings.Backup
    End Function
    ''' <summary>
    ''' Replaces the whole backup section with the request, saves the settings, then returns what is
    ''' stored; fields not sent are not merged with the old values.
    ''' </summary>
    Public Overrides Function OnPut(request As ServerBackupSettings) As Object
        ServerOb.BackendSettings.Backup = request
        ServerOb.BackendSettings.Save()
        Return ServerOb.BackendSettings.Backup
    End Function

    Protected Overrides Function Run(request As ServerBackupSettings) As Object
        ' Writes the requested URI to the console before rejecting the request with 405.
        Console.WriteLine(Me.RequestContext.AbsoluteUri)
        Return New HttpResult(HttpStatusCode.MethodNotAllowed, "Huh?")
    End Function

End Class
