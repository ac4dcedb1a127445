' Stand-in for AppCore, the maker's shared library: the licence (a stand-in that accepts no key and
' makes none; without a key the licence is a trial), the exception log, the hardware id, an HTTP
' POST and the Firebird connection strings.
Imports System.IO
Imports BackendServiceClient
Imports FirebirdSql.Data.FirebirdClient

Namespace AppCore

    Public Class License
        Public Enum ProgramVariant
            Starter
            Express
            Professional
        End Enum

        Public ReadOnly Property license_code As String
        Public ReadOnly Property ProvidedRequestCode As String
        Public ReadOnly Property isNotValidReason As String
        ' Settable only so that a test's own call can set a licence past the trial.
        Public Property IsTrialLicense As Boolean
        Public Property number_companies As Integer = 1
        Public Property number_computers As Integer = 1
        Public Property program_variant As ProgramVariant = ProgramVariant.Professional
        Public Property expires_year As Integer
        Public Property expires_month As Integer
        Public Property license_date As Date
        Public Property license_datelast As Date
        Public Property ExpiryDateStr As String = ""
        Public Property ExpiredReason As String = ""

        Public Sub New()
            Me.New(Nothing, Nothing, Nothing, Nothing)
        End Sub

        Public Sub New(key As String, requestcode As String, unused1 As Object, unused2 As Object)
            license_code = key
            ProvidedRequestCode = If(requestcode, Me.RequestCode())
            IsTrialLicense = String.IsNullOrEmpty(key)
            If Not IsTrialLicense Then isNotValidReason = "The license key is not valid"
        End Sub

        Public ReadOnly Property isValid As Boolean
            Get
                Return String.IsNullOrEmpty(isNotValidReason)
            End Get
        End Property

        Public ReadOnly Property ProgramVariantString As String
            Get
                Return program_variant.ToString()
            End Get
        End Property

        Public Function RequestCode() As String
            Return Utils.uniqueHardwareID
        End Function

        Public Function GenerateLicenseKey(requestcode As String) As String
            Throw New NotSupportedException("No license key can be made here")
        End Function

        Private Shared Function Marker(name As String) As Boolean
            Return File.Exists(Path.Combine(Utils.AppFolder, name))
        End Function

        Public Shared Function IsRetailVersionStarter() As Boolean
            Return Marker("starter.lic")
        End Function

        Public Shared Function IsRetailVersionExpress() As Boolean
            Return Marker("express.lic")
        End Function

        Public Shared Function IsRetailVersion() As Boolean
            Return IsRetailVersionStarter() OrElse IsRetailVersionExpress()
        End Function
    End Class

    Public Class Utils
        ' The backend's folder (BackendSettings.AppPath), where the marker files and logs lie.
        Friend Shared ReadOnly AppFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ellebex")

        Public Shared Sub LogException(ex As Exception, channel As String, build As String, user As String, show As Boolean, extra As Object)
            LogExceptionSilent(ex, channel, build, user, extra)
        End Sub

        Public Shared Sub LogExceptionSilent(ex As Exception, channel As String, build As String, dbname As String, extra As Object)
            Dim folder = Path.Combine(AppFolder, "logs")
            Directory.CreateDirectory(folder)
            File.AppendAllText(Path.Combine(folder, "exceptions.log"), String.Format("{0:u} [{1}] {2} {3}: {4}{5}", Date.Now, build, channel, dbname, ex, Environment.NewLine))
        End Sub

        Public Shared Function uniqueHardwareID() As String
            Dim macs = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().Select(Function(n) n.GetPhysicalAddress().ToString())
            Using sha = Security.Cryptography.SHA1.Create()
                Dim hash = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(Environment.MachineName & String.Join(",", macs)))
                Return BitConverter.ToString(hash, 0, 10).Replace("-", "")
            End Using
        End Function

        Public Shared Function WebPost(url As String, data As String) As String
            Using wc As New Net.WebClient()
                wc.Headers(Net.HttpRequestHeader.ContentType) = "application/json"
                Return wc.UploadString(url, data)
            End Using
        End Function
    End Class

    Public Class AppClass
        Private ReadOnly _srv As ServerInfo
        Private ReadOnly _db As ServerDatabase

        Public Sub New(srv As ServerInfo, db As ServerDatabase)
            _srv = srv
            _db = db
        End Sub

        Public Shared Function createFirebirdConnectionStringBuilder(srv As ServerInfo, db As ServerDatabase) As FbConnectionStringBuilder
            Return New FbConnectionStringBuilder With {.Database = db.DatabasePath, .UserID = "SYSDBA", .Password = "masterke",
                .DataSource = srv.server_firebird, .Port = srv.server_firebird_port}
        End Function

        Public Function getFirebirdConnectionStringNotPooled() As String
            Dim csb = createFirebirdConnectionStringBuilder(_srv, _db)
            csb.Pooling = False
            Return csb.ToString()
        End Function
    End Class
End Namespace
