Public Class VersionInfo

    Public Shared ReadOnly Property BuildVersion As Version
        Get
            Return GetType(VersionInfo).Assembly.GetName().Version
        End Get
    End Property

    ''' <summary>
    ''' The time the program file was written by the build.
    ''' </summary>
    Public Shared ReadOnly Property BuildDate As Date
        Get
            Return IO.File.GetLastWriteTime(GetType(VersionInfo).Assembly.Location)
        End Get
    End Property

End Class
