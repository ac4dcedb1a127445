Imports ServiceStack.Service
Imports BackendServiceClient
Imports AppCore
Imports System.Net
Imports ServiceStack.ServiceInterface
Imports ServiceStack.Common.Web
Public Class ProgramUpdate
    Inherits RestServiceBase(Of ProgramUpdateRequest)

    Property ServerOb As BackendWorkClass

    Public Overrides Function OnGet(request As ProgramUpdateRequest) As Object
        ' Update availability means only that the frontend installer exists in the server file
        ' folder.
        Dim serverfile As String = My.Computer.FileSystem.CombinePath(BackendSettings.ServerFilePath, "siFrontend_Update.exe")
        Dim exists As Boolean = My.Computer.FileSystem.FileExists(serverfile)
        ' Without fn, returns both installer URLs, each the REST base URL followed by /update/ and
        ' the installer name, plus the current version and the availability flag.
        If request.fn Is Nothing Then
            Dim p = New ProgramUpdateInfo()
            p.backend.Add(String.Format("{0}/update/siBackend_Update.exe", ServerOb.BackendSettings.ServerInfo.server_url_restws))
            p.frontend.Add(String.Format("{0}/update/siFrontend_Update.exe", ServerOb.BackendSettings.ServerInfo.server_url_restws))
            p.version = ServerOb.BackendSettings.ServerInfo.version
            p.update_available = exists

            Return p
        End If

        ' With fn set, the file name is echoed back unchanged and the availability check above
        ' goes unused.
        Return request.fn
    End Function

    Protected Overrides Function Run(request As ProgramUpdateRequest) As Object
        Return New HttpResult(HttpStatusCode.MethodNotAllowed, "Huh?")
    End Function
End Class
