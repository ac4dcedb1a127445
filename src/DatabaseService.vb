Imports ServiceStack.Service
Imports BackendServiceClient
Imports AppCore
Imports System.Net
Imports ServiceStack.ServiceInterface
Imports ServiceStack.Common.Web
Public Class DatabaseService
    Inherits RestServiceBase(Of ServerDatabase)

    Property ServerOb As BackendWorkClass

    ''' <summary>
    ''' Without an ID, lists every registered database as a new ServerDatabase with ID, description,
    ''' name and path; with an ID, returns only the first match, enriched by
    ''' ServerDatabaseMonitorEnhance, or 404 when none matches.
    ''' </summary>
    Public Overrides Function OnGet(request As ServerDatabase) As Object
        If request.ID Is Nothing Then
            Dim l As New List(Of ServerDatabase)
            For Each db In ServerOb.getRegisteredDBs
                Dim sdb As New ServerDatabase
                sdb.ID = db.ID
                sdb.Description = db.Description
                sdb.DatabaseName = db.DatabaseName
                sdb.DatabasePath = db.DatabasePath
                l.Add(sdb)
            Next
            Return l
        Else
            For Each db In ServerOb.getRegisteredDBs
                If db.ID = request.ID Then
                    Dim sdb As New ServerDatabase
                    sdb.ID = request.ID
                    sdb.DatabaseName = db.DatabaseName
                    sdb.Description = db.Description
                    sdb.DatabasePath = db.DatabasePath
                    ' Only the single-database reply gets monitoring details; the list reply is
                    ' never enriched.
                    ServerOb.ServerDatabaseMonitorEnhance(sdb)
                    Return sdb
                End If
            Next
            Return New HttpResult(HttpStatusCode.NotFound, "Database not found")
        End If

    End Function

    ''' <summary>
    ''' Only Description is stored; any other field in the request is echoed back but not saved.
    ''' Gives 404 when no registered ID matches.
    ''' </summary>
    Public Overrides Function OnPut(request As ServerDatabase) As Object
        For Each adb In ServerOb.getRegisteredDBs
            If adb.ID = request.ID Then
                adb.Description = request.Description
                ServerOb.BackendSettings.Save()
                Return request
            End If
        Next
        Return New HttpResult(HttpStatusCode.NotFound, "Database not found")
    End Function

    ''' <summary>
    ''' Checks run in a fixed order before anything is stored: validity (which throws), trial
    ''' license, company count, then any task in progress; each refusal is returned as an
    ''' HttpResult.
    ''' </summary>
    Public Overrides Function OnPost(request As ServerDatabase) As Object
        If Not request.IsValid Then
            Throw New Exception("Invalid")
        End If
        If ServerOb.License.IsTrialLicense Then
            Return New LicenseExceptionCompanyTrial().HTTPResult
        End If
        ' Check License count
        Dim co = ServerOb.DatabaseCountForLicensing + 1
        ' Counts the new database too: with number_companies 3 and DatabaseCountForLicensing 3, co
        ' is 4 and the request gets 402.
        If co > ServerOb.License.number_companies Then
            Return (New LicenseExceptionCompanyLimit()).HTTPResult
        End If
        If ServerOb.IsTaskInProgress Then
            Return (New TaskInProgressException).HTTPResult
        End If
        ' The request object itself is added to the settings list and saved before
        ' DatabasesUpgradeStart is called.
        ServerOb.BackendSettings.ServerInfo.databases.Add(request)
        ServerOb.BackendSettings.Save()
        ServerOb.DatabasesUpgradeStart()
        Return request
    End Function
    Public Overrides Function OnDelete(request As ServerDatabase) As Object
        ' Trial licenses cannot delete databases either.
        If ServerOb.License.IsTrialLicense Then
            Return New LicenseExceptionCompanyTrial().HTTPResult
        End If
        ' A registered database with a matching ID is removed and the settings saved; the request
        ' is echoed back whether or not a match was found.
        For Each adb In ServerOb.getRegisteredDBs
            If adb.ID = request.ID Then
                ServerOb.BackendSettings.ServerInfo.databases.Remove(adb)
                ServerOb.BackendSettings.Save()
            End If
        Next
        Return request
    End Function

    Protected Overrides Function Run(request As ServerDatabase) As Object
        Return New HttpResult(HttpStatusCode.MethodNotAllowed, "Huh?")
    End Function
End Class
