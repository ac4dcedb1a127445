Imports ServiceStack.Common.Web
Imports System.Net

''' <summary>
''' Base for backend errors that services turn into HTTP replies.
''' </summary>
Public Class BackendException
    Inherits Exception

    Property HTTPStatus As HttpStatusCode = HttpStatusCode.InternalServerError
    Property Reason As String
    ''' <summary>
    ''' Wraps the current status and reason in a ServiceStack HttpResult, so services in this
    ''' document return the error instead of throwing it.
    ''' </summary>
    Function HTTPResult() As HttpResult
        Return New HttpResult(HTTPStatus, Reason)
    End Function

    Sub New()
        MyBase.New()
    End Sub

End Class
