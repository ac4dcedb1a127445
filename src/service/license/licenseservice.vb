Imports ServiceStack.Service
Imports BackendServiceClient
Imports AppCore
Imports System.Net
Imports ServiceStack.ServiceInterface
Imports ServiceStack.Common.Web
Namespace service.license
Public Class licenseservice
    Inherits RestServiceBase(Of ServerLicense)

    Property ServerOb As BackendWorkClass

    Public Overrides Function OnGet(request As ServerLicense) As Object
        ' Only the stored license code is returned; the other ServerLicense fields keep their
        ' defaults.
        Dim s As New ServerLicense
        s.license_key = ServerOb.License.license_code
        Return s
    End Function

    Public Overrides Function OnPost(request As ServerLicense) As Object
        Dim licko = request.license_key
        ' Null, empty or whitespace-only keys are refused with 400.
        If String.IsNullOrWhiteSpace(licko) Then
            Return New HttpResult(HttpStatusCode.BadRequest, "License key not provided")
        End If

        ' The key is checked on its own; an empty or null isNotValidReason means it is valid.
        Dim lic = New AppCore.License(request.license_key, Nothing, Nothing, Nothing)
        If String.IsNullOrEmpty(lic.isNotValidReason) Then
            ' My.Settings is saved only when the new code differs from the stored key, while the
            ' retail upgrade and license save run for every valid key.
            If ServerOb.BackendSettings.ServerInfo.License.license_key <> lic.license_code Then
                My.Settings.Save()
            End If
            BackendSettings.UpgradeFromRetail()
            ServerOb.SaveNewLicense(lic.license_code)
            Dim s As New ServerLicense
            s.Valid = True
            s.Status = "OK"
            Return s
        End If
            ' Invalid keys get Valid False with the reason as Status.
            Dim sn As New ServerLicense
            sn.Valid = False
            sn.Status = lic.isNotValidReason
        Return sn
    End Function

    Protected Overrides Function Run(request As ServerLicense) As Object
        Return New HttpResult(HttpStatusCode.MethodNotAllowed, "Huh?")
    End Function
End Class
End Namespace
