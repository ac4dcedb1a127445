Imports ServiceStack.Service
Imports BackendServiceClient
Imports AppCore
Imports System.Net
Imports ServiceStack.ServiceInterface
Imports ServiceStack.Common.Web
Namespace service.license
Public Class retail_register
    Inherits RestServiceBase(Of LicenseRetailRegisterService_Request)

    Property ServerOb As BackendWorkClass

    ''' <summary>
    ''' Passes the registration request to ActivateRetailVersion on a Licensing helper made from the
    ''' current license and ServerOb; exceptions come back as a GenericResponse built from them, not
    ''' as an error status.
    ''' </summary>
    Public Overrides Function OnPost(request As LicenseRetailRegisterService_Request) As Object
        Dim response As New GenericResponse
        Dim lic As New Licensing(ServerOb.License, ServerOb)
        Try
            response = lic.ActivateRetailVersion(request)
        Catch ex As Exception
            response = New GenericResponse(ex)
        End Try
        Return response
    End Function

    Protected Overrides Function Run(request As LicenseRetailRegisterService_Request) As Object
        Return New HttpResult(HttpStatusCode.MethodNotAllowed, "Huh?")
    End Function
End Class
End Namespace
