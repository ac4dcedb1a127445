Imports AppCore
Imports BackendServiceClient

Public Class Licensing
    ''' <summary>
    ''' Supplies the request codes sent to the server, and its fields are overwritten during renewal
    ''' before a new key is generated from them.
    ''' </summary>
    Private License As License
    Private Shared ReadOnly serverurl As String = "http://ana.belbetra.example"
    ''' <summary>
    ''' Used only to persist a newly generated license key.
    ''' </summary>
    Private ServerOB As BackendWorkClass
    Sub New(lic As License, bwc As BackendWorkClass)
        License = lic
        ServerOB = bwc
    End Sub

    Function BuyNow(req As BuyNow_Request) As GenericResponse
        ' This setting is process-wide in ServiceStack, so it also affects any other serialisation
        ' that runs after this call.
        ServiceStack.Text.JsConfig.DateHandler = ServiceStack.Text.DateHandler.ISO8601

        ' Replaces any request code the caller set with the license's own.
        req.requestcode = License.RequestCode

        Dim responseJson = ""
        Dim requestJson As String = ""
        Dim serializer As New ServiceStack.Text.JsonSerializer(Of BuyNow_Request)
        Dim deserializer As New ServiceStack.Text.JsonSerializer(Of AnaServerResponse)

        requestJson = serializer.SerializeToString(req)
        Try
            responseJson = AppCore.Utils.WebPost(String.Format("{0}/license/buynow", serverurl), requestJson)
            Dim serverResponse As AnaServerResponse = deserializer.DeserializeFromString(responseJson)
            ' Only the server's response flag and result text are returned; web failures give
            ' their message, and anything else, including a reply that fails to parse, is wrapped
            ' whole.
            Return New GenericResponse(serverResponse.response, serverResponse.result)
        Catch ex As System.Net.WebException
            Return New GenericResponse(False, ex.Message)
        Catch ex As Exception

            Return New GenericResponse(ex)
        End Try
    End Function


    Function ActivateRetailVersion(req As LicenseRetailRegisterService_Request) As GenericResponse

        ServiceStack.Text.JsConfig.DateHandler = ServiceStack.Text.DateHandler.ISO8601

        ' The same code is later passed to GenerateLicenseKey, so the locally built key is tied to
        ' what was sent.
        req.serverid = License.RequestCode

        Dim responseJson As String = ""
        Dim requestJson As String = ""
        Dim serializer As New ServiceStack.Text.JsonSerializer(Of LicenseRetailRegisterService_Request)

        requestJson = serializer.SerializeToString(req)
        Try
            ' The reply is kept in responseJson but its content decides nothing; success means
            ' only that the post and the key saving did not throw.
            responseJson = AppCore.Utils.WebPost(String.Format("{0}/license/activate_retail", serverurl), requestJson)

            ' This is a work around because we are only installing retail version of CTS



            Dim _license As New AppCore.License
            _license.number_companies = 1
            _license.number_computers = 1
            ' The retail flags are checked in order, Starter before Express, and a build with
            ' neither flag gets a Professional key.
            If (AppCore.License.IsRetailVersionStarter) Then
                _license.program_variant = AppCore.License.ProgramVariant.Starter
            ElseIf (AppCore.License.IsRetailVersionExpress) Then
                _license.program_variant = AppCore.License.ProgramVariant.Express
            Else
                _license.program_variant = AppCore.License.ProgramVariant.Professional
            End If
            ' The locally built key is always for one company and one computer and expires January
            ' 2030.
            _license.expires_year = 2030
            _license.expires_month = 1

            Dim response As String = _license.GenerateLicenseKey(req.serverid)

            ServerOB.SaveNewLicense(response)
        Catch ex As System.Net.WebException
            ' DNS, connect and timeout failures get a message asking the user to retry after
            ' fixing the connection; other web errors return their raw message.
            If ex.Status = Net.WebExceptionStatus.NameResolutionFailure _
                Or ex.Status = Net.WebExceptionStatus.ConnectFailure Or ex.Status = Net.WebExceptionStatus.Timeout Then
                Return New GenericResponse(False, "Problem with Internet connection. After internet has been fixed just double click on the BelbeTra+ 2.0 icon again and this form will show again.")
            Else
                Return New GenericResponse(False, ex.Message)
            End If
        Catch ex As Exception
            Return New GenericResponse(ex)
        End Try


        ' Reached only when the key was generated and saved without an exception.
        Return New GenericResponse(True, "Successfully Activated")
    End Function
    Function RenewLicenseViaInternet() As GenericResponse
        ServiceStack.Text.JsConfig.DateHandler = ServiceStack.Text.DateHandler.ISO8601

        Dim d As New Dictionary(Of String, Object)
        ' The same dictionary is reused for the second post, so the request code is sent again
        ' alongside the new key details.
        d("provided_request_code") = License.ProvidedRequestCode

        Dim responseJson As String = ""
        Dim requestJson As String = ""
        Dim serializer As New ServiceStack.Text.JsonSerializer(Of Dictionary(Of String, Object))

        requestJson = serializer.SerializeToString(d)
        Dim serverResponse As Dictionary(Of String, Object)
        Try
            responseJson = AppCore.Utils.WebPost(String.Format("{0}/license", serverurl), requestJson)
            serverResponse = serializer.DeserializeFromString(responseJson)
        Catch ex As System.Net.WebException
            Return New GenericResponse(False, ex.Message)
        Catch ex As Exception
            Return New GenericResponse(ex)
        End Try


        ' When the first reply is not true, nothing is changed and the server's result text is
        ' returned at the end.
        If serverResponse("response") = True Then
            Try
                License.number_companies = CInt(serverResponse("number_companies"))
                License.number_computers = CInt(serverResponse("number_computers"))
                License.program_variant = CInt(serverResponse("program_variant"))

                Dim expires As DateTime
                ' Expiry is pushed to next month after the 20th: on 25 March it becomes April, on
                ' 10 March it stays March, and on 25 December it becomes January of the next year;
                ' only year and month are kept.
                If (DateTime.Today.Day > 20) Then
                    expires = DateTime.Today.AddMonths(1)
                Else
                    expires = DateTime.Today
                End If
                License.expires_year = expires.Year
                License.expires_month = expires.Month

                ' The key is built from the License fields just updated and parsed back into a new
                ' License, whose code and fields are what get reported and saved.
                Dim newLicense As New AppCore.License(License.GenerateLicenseKey(License.ProvidedRequestCode), License.ProvidedRequestCode, Nothing, Nothing)

                d("licence_code") = newLicense.license_code
                d("number_companies") = newLicense.number_companies
                d("number_computers") = newLicense.number_computers
                d("program_variant") = Int(newLicense.program_variant)
                d("program_variant_string") = newLicense.ProgramVariantString
                d("build_string") = VersionInfo.BuildDate
                requestJson = serializer.SerializeToString(d)
                responseJson = AppCore.Utils.WebPost(String.Format("{0}/license", serverurl), requestJson)
                ' The second reply replaces the first, and its response and result decide what the
                ' method returns.
                serverResponse = serializer.DeserializeFromString(responseJson)

                ' Settings are upgraded and the key saved whatever the second reply says; an
                ' exception at any step here skips the remaining steps.
                BackendSettings.UpgradeFromRetail()

                ServerOB.SaveNewLicense(newLicense.license_code)

                Return New GenericResponse(CBool(serverResponse("response")), serverResponse("result").ToString)
            Catch ex As Exception
                Return New GenericResponse(ex)
            End Try
        End If

        Return New GenericResponse(False, serverResponse("result").ToString)
    End Function
End Class
