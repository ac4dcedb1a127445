Imports ServiceStack.Service
Imports ServiceStack.Text
Imports ServiceStack.ServiceInterface
Imports BackendServiceClient
Public Class HelloService
    Inherits ServiceBase(Of Hello)

    ''' <summary>
    ''' No space is added after the comma, so Name "World" gives "Hello,World".
    ''' </summary>
    Protected Overrides Function Run(request As Hello) As Object
        Dim response As New HelloResponse()
        response.Result = "Hello," & request.Name
        Return response
    End Function
End Class
