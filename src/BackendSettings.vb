' Holds the backend settings, kept encrypted in backend.settings under an "ellebex" folder inside
' common application data. Load starts from defaults and replaces them with the decrypted,
' deserialized file when that file exists. A legacy settings.ini may then override the default
' database path, and finally PopulateServerInfo overwrites the machine-specific fields. Save
' serializes and encrypts the whole object back to the same file. ValidateLicense copies the state
' of a license into ServerInfo.License.
Imports System.IO
Imports BackendServiceClient
Imports System.Net
Imports ServiceStack.Text
Imports ServiceStack.Common

Public Class BackendSettings
  Public Property ServerInfo As ServerInfo
  Public Property Backup As ServerBackupSettings

  Public Shared ReadOnly Property AppPath As String
    Get
      ' Creates the folder on first access if it is missing; the other path properties build on
      ' this one.
      Dim path As String = My.Computer.FileSystem.CombinePath(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), "ellebex")
      If Not My.Computer.FileSystem.DirectoryExists(path) Then
        My.Computer.FileSystem.CreateDirectory(path)
      End If
      Return path
    End Get
  End Property

  Public Shared ReadOnly Property FallbackDefaultDatabasePath As String
    Get
      Dim dbpath As String = My.Computer.FileSystem.CombinePath(AppPath, "databases")
      If Not My.Computer.FileSystem.DirectoryExists(dbpath) Then
        My.Computer.FileSystem.CreateDirectory(dbpath)
      End If
      Return dbpath
    End Get
  End Property

  Public Shared ReadOnly Property ServerFilePath As String
    Get
      Dim filepath As String = My.Computer.FileSystem.CombinePath(AppPath, "files")
      If Not My.Computer.FileSystem.DirectoryExists(filepath) Then
        My.Computer.FileSystem.CreateDirectory(filepath)
      End If
      Return filepath
    End Get
  End Property

  Public Property DefaultDatabasePath As String

  Private Sub New()
    Backup = New ServerBackupSettings()
    ServerInfo = New ServerInfo()
    ' Load can replace this default with the value from backend.settings or settings.ini.
    DefaultDatabasePath = FallbackDefaultDatabasePath
  End Sub

  Private Sub PopulateServerInfo()
    Dim hostname As String = My.Computer.Name
    ' Clearing first keeps repeated calls from adding duplicates. Only IPv4 addresses are kept.
    ServerInfo.IPaddresses.Clear()
    For Each address As IPAddress In Dns.GetHostEntry(hostname).AddressList()
      If (address.AddressFamily = Sockets.AddressFamily.InterNetwork) Then
        Console.WriteLine("IP: {0}", address.ToString())
        ServerInfo.IPaddresses.Add(address.ToString())
      End If
    Next

    ' prefix solo rest api
    ServerInfo.server_url_restws = String.Format("http://{0}:{1}", hostname, 55503)

    'create pub sub like patterns
    'publisher
    ServerInfo.server_url_pub = String.Format("tcp://{0}:{1}", hostname, 55501)

    'server id
    ServerInfo.server_id = ServerMachineID

    ServerInfo.server_hostname = hostname

    ServerInfo.server_firebird = hostname
    ServerInfo.server_firebird_port = 55504

    'get version string
    ServerInfo.version = VersionInfo.BuildVersion.ToString()

    ' Rebuilt on every load, so any stored backup location is replaced. Its path follows
    ' DefaultDatabasePath, so "D:\db" gives "D:\db\backup".
    Backup.DefaultBackupLocation = New ServerBackupLocation
    Backup.DefaultBackupLocation.Path = My.Computer.FileSystem.CombinePath(DefaultDatabasePath, "backup")
    Backup.DefaultBackupLocation.Compress = True
    Backup.DefaultBackupLocation.NewestOnly = False
    Backup.DefaultBackupLocation.WithImages = True
  End Sub

  Private ReadOnly Property ServerMachineID As String
    Get
      ' The hardware ID is fetched once per instance and then cached.
      If _ServerMachineID Is Nothing Then
        _ServerMachineID = AppCore.Utils.uniqueHardwareID
      End If
      Return _ServerMachineID
    End Get
  End Property
  Private _ServerMachineID As String = Nothing


  Public Shared Function Load() As BackendSettings
    Dim res As New BackendSettings()
    'load from the settings file
    Dim settingsfile As String = My.Computer.FileSystem.CombinePath(AppPath, "backend.settings")
    If (My.Computer.FileSystem.FileExists(settingsfile)) Then
      Try
        Dim str As String = My.Computer.FileSystem.ReadAllText(settingsfile)
        str = BackendWorkClass.DecryptString(str)
        ' A successful read replaces the default instance completely. On any failure the error is
        ' logged and the defaults are kept.
        res = TypeSerializer.DeserializeFromString(Of BackendSettings)(str)
      Catch ex As Exception
        LogExceptionSilent(ex, "", "")
      End Try
    End If

    'check legacy ini file 
    'this can overwrite the file storage one
    settingsfile = My.Computer.FileSystem.CombinePath(AppPath, "settings.ini")
    If (My.Computer.FileSystem.FileExists(settingsfile)) Then
      Try
        Dim ini As New IniParser(settingsfile)
        Dim ddpath As String = ini.GetSetting("general", "defaultdatabasepath")
        ' The ini value is used only when it names a folder that exists; otherwise the current
        ' path stays.
        If My.Computer.FileSystem.DirectoryExists(ddpath) Then
          res.DefaultDatabasePath = ddpath
        End If
      Catch ex As Exception
        LogExceptionSilent(ex, "", "")
      End Try

    End If

    'write fields that cant be saved into settings file
    res.PopulateServerInfo()

    Return res
  End Function


  Public Sub ValidateLicense(lic As AppCore.License)
    Dim sli As ServerLicense = Me.ServerInfo.License
    sli.Valid = lic.isValid
    ' The status is "Trial" or "Valid" for a valid license, and the license's own reason when it
    ' is not valid.
    If sli.Valid Then
      If lic.IsTrialLicense Then
        sli.Status = "Trial"
      Else
        sli.Status = "Valid"
      End If
    Else
      sli.Status = lic.isNotValidReason
    End If
    sli.Expires = String.Format("{0} {1}", lic.ExpiryDateStr, lic.ExpiredReason)
    sli.Companies = lic.number_companies
    sli.Computers = lic.number_computers
    sli.LicenseRequestCode = lic.RequestCode()
    sli.VariantStr = lic.ProgramVariantString
    sli.license_key_date = lic.license_date
    sli.license_lastdate = lic.license_datelast
    sli.IsRetailVersion = AppCore.License.IsRetailVersion()
    sli.IsTrial = lic.IsTrialLicense

    ' For a retail build, a trial license is reported as "Activation Required" instead of "Trial".
    If sli.IsRetailVersion And sli.IsTrial Then
      sli.Status = "Activation Required"
    End If

    If sli.IsRetailVersion Then
      ' A variant of "Pro" becomes "Retail:Pro".
      sli.VariantStr = "Retail:" & sli.VariantStr
    End If
  End Sub

  Public Shared Sub UpgradeFromRetail()
    ' The two checks are independent, so both license files are deleted when both conditions hold.
    If AppCore.License.IsRetailVersionStarter Then
      'remove the starter.lic file
      My.Computer.FileSystem.DeleteFile(My.Computer.FileSystem.CombinePath(BackendSettings.AppPath, "starter.lic"))
    End If

    If AppCore.License.IsRetailVersionExpress Then
      'remove the express.lic file
      My.Computer.FileSystem.DeleteFile(My.Computer.FileSystem.CombinePath(BackendSettings.AppPath, "express.lic"))
    End If
  End Sub


  Public Sub Save()
    Dim settingsfile As String = My.Computer.FileSystem.CombinePath(BackendSettings.AppPath, "backend.settings")
    ' Every property is written, including the ServerInfo fields that Load later recomputes. The
    ' file is overwritten, not appended to.
    Dim str As String = TypeSerializer.SerializeToString(Of BackendSettings)(Me)
    str = BackendWorkClass.EncryptString(str)
    My.Computer.FileSystem.WriteAllText(settingsfile, str, False)
  End Sub
End Class
