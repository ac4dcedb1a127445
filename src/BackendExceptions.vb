Imports System.Net

Public Class LicenseExceptionCompanyLimit
    Inherits BackendException
    Sub New()
        MyBase.New()
        Reason = "No more companies allowed by license - Please contact BelbeTra to increase this limit"
        ' 402 Payment Required marks a licensing limit rather than a server fault.
        HTTPStatus = HttpStatusCode.PaymentRequired
    End Sub
End Class

Public Class LicenseExceptionCompanyTrial
    Inherits BackendException
    Sub New()
        MyBase.New()
        Dim ns As XNamespace
            ns = ""

        Dim n_msg As XName = ns + "msg"

        ' Only the advice differs: retail installs are told to activate, others to purchase.
        If AppCore.License.IsRetailVersion Then
             Reason = "Only demo database allowed in trial version - Please activate your retail version"
        Else
            Reason = "Only demo database allowed in trial version - Please contact BelbeTra to purchase"
        End If

        ' The contact lines go into an XElement and are read back through Value, then joined after
        ' a new line onto the reason chosen above.
        Reason = Reason & vbNewLine & New XElement(n_msg, "E-mail: info@vendor.example" & vbLf &
                  "Tel.No:  +00 (0)00 000 0000" & vbLf &
                  "www.vendor.example").Value

        HTTPStatus = HttpStatusCode.PaymentRequired
    End Sub

End Class

Public Class TaskInProgressException
    Inherits BackendException
    Sub New()
        MyBase.New()
        Reason = "Another task (backup,database upgrade,etc) is in progress. Please wait for it to finish."
        ' 503 tells clients the refusal is temporary while another task runs.
        HTTPStatus = HttpStatusCode.ServiceUnavailable
    End Sub

End Class
