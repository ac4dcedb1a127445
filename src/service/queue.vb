Imports ServiceStack.Service
Imports BackendServiceClient
Imports AppCore
Imports System.Net
Imports ServiceStack.ServiceInterface
Imports ServiceStack.Common.Web
Imports directdata


Namespace service
Public Class queue
    Inherits RestServiceBase(Of BackendServiceClient.RequestResponseObjects.Queue)

    Property ServerOb As BackendWorkClass

    Public Overrides Function OnPost(request As BackendServiceClient.RequestResponseObjects.Queue) As Object

        ' Answers OK as soon as AddToQueue returns; the reply confirms only the hand-over, not
        ' that the item was processed.
        ServerOb.AddToQueue(request)
        Return New GenericResponse("OK")


    End Function

    Protected Overrides Function Run(request As BackendServiceClient.RequestResponseObjects.Queue) As Object
        ' Requests that reach Run instead of a verb handler get 405.
        Return New HttpResult(HttpStatusCode.MethodNotAllowed, "Huh?")
    End Function
End Class
End Namespace
