Imports log4net
Imports log4net.Core

Public Class LogExceptionLog4Net
    Inherits log4net.Appender.AppenderSkeleton

    ''' <summary>
    ''' Only events that carry an exception are forwarded; if forwarding throws, that error goes to
    ''' the root logger.
    ''' </summary>
    Protected Overrides Sub Append(loggingEvent As log4net.Core.LoggingEvent)

        If loggingEvent.ExceptionObject Is Nothing Then Exit Sub
        Try
            AppCore.Utils.LogExceptionSilent(loggingEvent.ExceptionObject, "log4net", VersionInfo.BuildDate.ToString("dd MMM yyyy HH:mm"), "", Nothing)
        Catch ex As Exception
            LogExceptionSilent(ex)
        End Try
    End Sub

    Public Sub New()
        ' Events below Error never reach Append.
        Threshold = Level.Error
    End Sub

End Class
