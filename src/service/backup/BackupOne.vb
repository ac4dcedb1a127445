Imports ServiceStack.Service
Imports BackendServiceClient
Imports AppCore
Imports ServiceStack.ServiceInterface
Imports ServiceStack.Common.Web

Namespace service.backup
Public Class BackupOne
    Inherits RestServiceBase(Of BackupOneRequest)

    Property ServerOb As BackendWorkClass

    Protected Overrides Function Run(request As BackupOneRequest) As Object
        ' Delegates to the base class.
        Return MyBase.Run(request)
    End Function

    ''' <summary>
    ''' Returns a ServerTask holding only the ID from BackupOneAsync; the outcome of the backup is
    ''' not part of this reply.
    ''' </summary>
    Public Overrides Function OnPost(request As BackupOneRequest) As Object
        Dim ss As New ServerTask
        ss.TaskID = ServerOb.BackupOneAsync(request)
        Return ss
    End Function
End Class
End Namespace
