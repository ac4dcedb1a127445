Imports ServiceStack.Service
Imports BackendServiceClient
Imports AppCore
Imports System.Net
Imports ServiceStack.ServiceInterface
Imports ServiceStack.Common.Web
Imports directdata
Imports System.Reflection


Namespace service
Public Class query
    Inherits RestServiceBase(Of query_request)

    Property ServerOb As BackendWorkClass

    Public Overrides Function OnPost(request As query_request) As Object
        ' Timing starts before the lock, so the printed time includes any wait for DDXLOCK.
        Dim watch As System.Diagnostics.Stopwatch = New System.Diagnostics.Stopwatch()
        watch.Start()
        ' Every query waits on the shared DDXLOCK, so one slow query delays all the others.
        SyncLock (BackendWorkClass.DDXLOCK)
            Try
                For Each da In ServerOb.getRegisteredDBs
                    If da.ID = request.databaseID Then
                        ' A new DirectDataContext is opened per request from the Firebird
                        ' connection string of the matched database.
                        Dim ddx As New DirectDataContext(AppClass.createFirebirdConnectionStringBuilder(ServerOb.Server, da).ToString())
                        ' With response_type set, the sql is ignored: query_response(Of T) is
                        ' built by reflection and filled from DirectDataContext.All(Of T); for
                        ' example, type Customer gives query_response(Of Customer) holding all its
                        ' rows as a list.
                        If request.response_type IsNot Nothing Then
                            Dim theActualGenericClassType As Type = request.response_type
                            Dim theGenericResponseType As Type = GetType(query_response(Of )).MakeGenericType(theActualGenericClassType)
                            Dim r = System.Activator.CreateInstance(theGenericResponseType)
                            ' r is typed Object, so success and result are set by late binding.
                            r.success = True
                            Dim d As MethodInfo = GetType(DirectDataContext).GetMethod("All").MakeGenericMethod(theActualGenericClassType)
                            Dim result = d.Invoke(ddx, Nothing)
                            r.result = result.asList
                            watch.Stop()
                            Console.WriteLine("Elapsed: {0}ms", watch.ElapsedMilliseconds)
                            Return r

                        Else

                            Dim r = New query_response
                            r.success = True
                            ' With no parameters the SQL runs as given; otherwise the parameters
                            ' are passed along with it.
                            If request.parameters Is Nothing Then
                                r.result = ddx.getSQLvalues(request.sql)
                            Else
                                r.result = ddx.getSQLvalues(request.sql, request.parameters)
                            End If
                            watch.Stop()
                            Console.WriteLine("Elapsed: {0}ms", watch.ElapsedMilliseconds)
                            Return r
                        End If
                    End If
                Next
            Catch ex As Exception

                ' Failures from the connection, the reflection or the query come back as success
                ' False with the exception message, not as an HTTP error.
                Dim response = New query_response()
                response.success = False
                response.errormsg = ex.Message
                Return response
            End Try
        End SyncLock
        ' Reached only when no registered database matches databaseID.
        Dim r2 = New query_response()
        r2.success = False
        r2.errormsg = "Unknown"
        Return r2

    End Function

    Protected Overrides Function Run(request As query_request) As Object
        Return New HttpResult(HttpStatusCode.MethodNotAllowed, "Huh?")
    End Function
End Class


End Namespace
