Imports System.Threading

Imports Topshelf
Imports Topshelf.HostConfigurators
Imports Topshelf.ServiceConfigurators

Imports log4net
Imports log4net.Appender
Imports log4net.Config
Imports log4net.Layout

Module Main

    ''' <summary>
    ''' Attaches four appenders to the root logger: coloured console, full run log, a Warn-and-above
    ''' error log with stack traces, and the Error forwarder.
    ''' </summary>
    Private Sub ConfigureLog4Net()
        Dim rep = LogManager.GetRepository()
        ' The repository lets every level through, so each appender's own threshold decides what
        ' it keeps.
        rep.Threshold = log4net.Core.Level.All

        Dim ca = New ManagedColoredConsoleAppender
        ca.Threshold = log4net.Core.Level.All
        ca.Layout = New PatternLayout("%-5level [%thread]: %message%newline%exception")
        ' All levels print green by default; the second mapping makes Error lines red.
        Dim lc = New ManagedColoredConsoleAppender.LevelColors
        lc.Level = log4net.Core.Level.All
        lc.ForeColor = ConsoleColor.Green
        ca.AddMapping(lc)
        Dim lcc = New ManagedColoredConsoleAppender.LevelColors
        lcc.Level = log4net.Core.Level.Error
        lcc.ForeColor = ConsoleColor.Red
        ca.AddMapping(lcc)
        ' Appender properties take effect only once ActivateOptions runs, so each appender calls
        ' it after being configured.
        ca.ActivateOptions()

        Dim frn As New RollingFileAppender
        frn.Threshold = log4net.Core.Level.All
        frn.AppendToFile = True
        ' Composite mode rolls on both date and size, here at 4 MB with up to 4 backups kept.
        frn.RollingStyle = RollingFileAppender.RollingMode.Composite

        frn.MaximumFileSize = "4MB"
        frn.MaxSizeRollBackups = 4
        frn.Layout = New PatternLayout("%d{dd MMM yyyy HH:mm} %-5level [%thread]: %message%newline")
        frn.File = My.Computer.FileSystem.CombinePath(BackendSettings.AppPath, "logs\backend.run.log")
        frn.ActivateOptions()

        Dim ex As New RollingFileAppender
        ' Keeps only Warn and above and adds the exception plus up to 50 stack frames of detail.
        ex.Threshold = log4net.Core.Level.Warn
        ex.AppendToFile = True
        ex.RollingStyle = RollingFileAppender.RollingMode.Composite

        ex.MaximumFileSize = "4MB"
        ex.MaxSizeRollBackups = 4
        ex.Layout = New PatternLayout("%d{dd MMM yyyy HH:mm} %-5level [%thread]: %message%newline%exception%stacktracedetail{50}")
        ex.File = My.Computer.FileSystem.CombinePath(BackendSettings.AppPath, "logs\backend.error.log")


        ex.ActivateOptions()

        Dim exlog As New LogExceptionLog4Net
        ' Attaches all four appenders to the root logger, so every named logger inherits them.
        BasicConfigurator.Configure(ca, frn, ex, exlog)
    End Sub

    Sub Main()
        ' Logging is set up first so that ServiceStack and the service host can log from their
        ' first call.
        ConfigureLog4Net()

        ' Routes ServiceStack's internal logging into the log4net setup above.
        ServiceStack.Logging.LogManager.LogFactory = New ServiceStack.Logging.Log4Net.Log4NetFactory(False)

        ' The service runs as LocalSystem, starts automatically and waits for the named database
        ' service and the event log; each start calls Backend.StartAsync and each stop calls
        ' Backend.Stop.
        Dim serviceHost As Host = HostFactory.[New](Sub(x As HostConfigurator)
                                                      x.RunAsLocalSystem()
                                                      x.SetDescription("sibackend")
                                                      x.SetDisplayName("sibackend")
                                                      x.SetServiceName("sibackend")
                                                      x.StartAutomatically()
                                                      x.DependsOn("FirebirdServersifirebird")
                                                      x.DependsOnEventLog()
                                                      x.Service(Of Backend)(
                                                          Sub(s As ServiceConfigurator(Of Backend))
                                                              s.ConstructUsing(Function(name As String) New Backend())
                                                              s.WhenStarted(Sub(tc) tc.StartAsync())
                                                              s.WhenStopped(Sub(tc) tc.Stop())
                                                          End Sub)
                                                  End Sub)
        ' Blocks until the service stops or the console host exits.
        serviceHost.Run()
    End Sub

End Module
