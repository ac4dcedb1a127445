Imports log4net

Public Module GlobalMod

    ''' <summary>
    ''' Initialised once, when the module is first used, so it keeps that day's date for the rest of
    ''' the process and does not move on at midnight.
    ''' </summary>
    Public _datum_today As Date = Date.Today

    Public Sub LogException(ex As Exception, Optional channel As String = "")
        Try
            ' If formatting the build date or the first call throws, the catch repeats the log
            ' call with an empty build string so the exception is still recorded.
            AppCore.Utils.LogException(ex, channel, VersionInfo.BuildDate.ToString("dd MMM yyyy HH:mm"), "", False, Nothing)
        Catch exv As Exception
            AppCore.Utils.LogException(ex, channel, "", "", False, Nothing)

        End Try
    End Sub

    Public Sub LogExceptionSilent(ex As Exception, Optional channel As String = "", Optional dbname As String = "")
        Try
            ' Goes through the "root" log4net logger at Error level; channel and dbname are only
            ' used if that logger itself throws.
            Dim logger As ILog = LogManager.GetLogger("root")

            logger.Error(ex.Message, ex)
        Catch exv As Exception
            AppCore.Utils.LogExceptionSilent(ex, channel, "", "", Nothing)
        End Try
    End Sub

End Module
