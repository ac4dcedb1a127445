Imports System.Net
Imports System.Reflection
Imports FirebirdSql.Data.FirebirdClient
Imports ServiceStack.Text

''' <summary>
''' The service as Main starts it (Backend.Start), with a new Firebird database registered in its
''' settings; shared by every test, which call it over HTTP.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable

    ''' <summary>
    ''' Before the first test, the constructor wipes the temporary folder and removes the settings
    ''' file so that Load gives defaults. It then creates a fresh Firebird database, registers and
    ''' saves it, starts the service, and reaches its private worker by reflection. Dispose stops
    ''' the service and puts back or removes the settings file. Api and ApiGet talk to the service
    ''' on localhost port 55503, and WaitForTasks polls the worker's task flag.
    ''' </summary>
    Public ReadOnly Service As New Backend()
    Public ReadOnly Work As BackendWorkClass
    Public Shared ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "backendtests")
    Public Shared ReadOnly Db As New ServerDatabase With {.ID = "shop1", .DatabaseName = "shop", .Description = "Shop", .DatabasePath = IO.Path.Combine(Folder, "shop.fdb")}

    ' The service's own settings file, put back when the tests end.
    Private ReadOnly _settingsFile As String = IO.Path.Combine(BackendSettings.AppPath, "backend.settings")
    ''' <summary>
    ''' Read during construction, before New deletes the file; Nothing when no file existed, in
    ''' which case Dispose deletes the test settings instead.
    ''' </summary>
    Private ReadOnly _userSettings As Byte() = If(IO.File.Exists(_settingsFile), IO.File.ReadAllBytes(_settingsFile), Nothing)

    Public Sub New()
        If IO.Directory.Exists(Folder) Then IO.Directory.Delete(Folder, True)
        IO.Directory.CreateDirectory(Folder)
        ' Without the file, Load below starts from the defaults, so the test database is the only
        ' one registered.
        IO.File.Delete(_settingsFile)
        Dim settings = BackendSettings.Load()
        FbConnection.CreateDatabase(AppCore.AppClass.createFirebirdConnectionStringBuilder(settings.ServerInfo, Db).ToString(), overwrite:=True)
        settings.ServerInfo.databases.Add(Db)
        settings.Save()
        Service.Start()
        ' Backend keeps its worker in the non-public instance property _backend; the tests use it
        ' for settings, the licence, the server and task state.
        Work = GetType(Backend).GetProperty("_backend", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Service)
        ' Lets the tasks started with the service finish before any test runs.
        WaitForTasks()
    End Sub

    Public Sub WaitForTasks()
        ' Gives up after 600 checks at 100 ms, about 60 seconds, and returns without failing even
        ' if a task is still running.
        For i = 1 To 600
            If Not Work.IsTaskInProgress Then Return
            Threading.Thread.Sleep(100)
        Next
    End Sub

    Public Function Ddx(path As String) As directdata.DirectDataContext
        ' Builds a context for any database file on the worker's server, including restored copies
        ' and the second test database.
        Return New directdata.DirectDataContext(AppCore.AppClass.createFirebirdConnectionStringBuilder(Work.Server, New ServerDatabase With {.DatabasePath = path}).ToString())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Service.Stop()
        If _userSettings IsNot Nothing Then IO.File.WriteAllBytes(_settingsFile, _userSettings) Else IO.File.Delete(_settingsFile)
    End Sub

    ''' <summary>
    ''' Calls the API; answers the status code and the body.
    ''' </summary>
    Public Shared Function Api(method As String, path As String, Optional body As Object = Nothing) As Tuple(Of Integer, String)
        Dim req = CType(WebRequest.Create("http://localhost:55503" & path), HttpWebRequest)
        req.Method = method
        If body IsNot Nothing Then
            ' Serialized with the runtime type, so properties of the actual request class are all
            ' sent.
            Dim bytes = Text.Encoding.UTF8.GetBytes(JsonSerializer.SerializeToString(body, body.GetType()))
            req.ContentType = "application/json"
            req.GetRequestStream().Write(bytes, 0, bytes.Length)
        End If
        Dim resp As HttpWebResponse
        Try
            resp = req.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = ex.Response
        End Try
        Using r As New IO.StreamReader(resp.GetResponseStream())
            Return Tuple.Create(CInt(resp.StatusCode), r.ReadToEnd())
        End Using
    End Function

    Public Shared Function ApiGet(Of T)(path As String) As T
        Dim res = Api("GET", path)
        Assert.Equal(200, res.Item1)
        Return JsonSerializer.DeserializeFromString(Of T)(res.Item2)
    End Function
End Class

''' <summary>
''' Every test class marked with the "service" collection shares this one fixture instance, and
''' xUnit does not run that collection's tests in parallel.
''' </summary>
<CollectionDefinition("service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class
