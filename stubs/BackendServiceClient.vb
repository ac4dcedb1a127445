' Stand-in for BackendServiceClient, the library of request and response classes that the
' backend shares with its clients: only the classes and members the backend uses.
Namespace BackendServiceClient

    Public Class Hello
        Public Property Name As String
    End Class

    Public Class HelloResponse
        Public Property Result As String
    End Class

    Public Class ServerInfo
        Public Property server_hostname As String
        Public Property server_id As String
        Public Property server_url_restws As String
        Public Property server_url_pub As String
        Public Property server_firebird As String
        Public Property server_firebird_port As Integer
        Public Property version As String
        Public Property IPaddresses As New List(Of String)
        Public Property License As New ServerLicense
        Public Property databases As New List(Of ServerDatabase)
    End Class

    Public Class ServerLicense
        Public Property license_key As String
        Public Property Valid As Boolean
        Public Property Status As String
        Public Property Expires As String
        Public Property Companies As Integer
        Public Property Computers As Integer
        Public Property LicenseRequestCode As String
        Public Property VariantStr As String
        Public Property license_key_date As Date
        Public Property license_lastdate As Date
        Public Property IsRetailVersion As Boolean
        Public Property IsTrial As Boolean
    End Class

    Public Class ServerDatabase
        Public Property ID As String
        Public Property DatabaseName As String
        Public Property Description As String
        Public Property DatabasePath As String
        ' Monitoring fields, filled by BackendWorkClass.ServerDatabaseMonitorEnhance.
        Public Property FileSize As Long
        Public Property Connections As Integer

        Public Function IsValid() As Boolean
            Return Not (String.IsNullOrEmpty(ID) OrElse String.IsNullOrEmpty(DatabaseName) OrElse String.IsNullOrEmpty(DatabasePath))
        End Function
    End Class

    Public Class ServerSettings
        Public Property AppFolder As String
        Public Property DefaultDatabaseFolder As String
        Public Property FileFolder As String
    End Class

    Public Class ServerBackupLocation
        Public Property Path As String
        Public Property Compress As Boolean
        Public Property NewestOnly As Boolean
        Public Property WithImages As Boolean
    End Class

    Public Class ServerBackupSettings
        Public Property DefaultBackupLocation As ServerBackupLocation
        Public Property backups2keep As Integer
    End Class

    Public Class BackupOneRequest
        Public Property Database As ServerDatabase
        Public Property BackupLocation As ServerBackupLocation
        Public Property BackupFilePath As String
    End Class

    Public Class ServerTask
        Public Property TaskID As String
    End Class

    Public Class ServerTaskProgress
        Public Property TaskID As String
        Public Property Message As String
        Public Property Percent As Integer
    End Class

    Public Class ProgramUpdateRequest
        Public Property fn As String
    End Class

    Public Class ProgramUpdateInfo
        Public Property backend As New List(Of String)
        Public Property frontend As New List(Of String)
        Public Property version As String
        Public Property update_available As Boolean
    End Class

    Public Class query_request
        Public Property databaseID As String
        Public Property sql As String
        Public Property parameters As Dictionary(Of String, Object)
        Public Property response_type As Type
    End Class

    Public Class query_response
        Public Property success As Boolean
        Public Property errormsg As String
        Public Property result As List(Of Dictionary(Of String, Object))
    End Class

    Public Class query_response(Of T)
        Public Property success As Boolean
        Public Property errormsg As String
        Public Property result As List(Of T)
    End Class

    Public Class GenericResponse
        Public Property response As Boolean
        Public Property result As String

        Public Sub New()
        End Sub

        Public Sub New(response As Boolean, result As String)
            Me.response = response
            Me.result = result
        End Sub

        Public Sub New(result As String)
            Me.New(True, result)
        End Sub

        Public Sub New(ex As Exception)
            Me.New(False, ex.Message)
        End Sub
    End Class

    Public Class AnaServerResponse
        Public Property response As Boolean
        Public Property result As String
    End Class

    Public Class BuyNow_Request
        Public Property requestcode As String
    End Class

    Public Class LicenseRetailRegisterService_Request
        Public Property serverid As String
    End Class

    Namespace RequestResponseObjects
        Public Class Queue
            Public Property queue_name As String
            Public Property qkey As String
            Public Property qvalue As String
            Public Property database As ServerDatabase
        End Class
    End Namespace
End Namespace
