Imports NLog.Config
Imports NLog.Targets

Public Module Logging
    Public ReadOnly Logger As NLog.Logger = NLog.LogManager.GetLogger("PhotoPPK")

    ' Writes Info and above to logfile.txt beside the executable (HelpForm exports this file).
    Public Sub ConfigureLogging()
        Dim config As New LoggingConfiguration()
        Dim target As New FileTarget("logfile") With {.FileName = IO.Path.Combine(Application.StartupPath, "logfile.txt"),
            .Layout = "${longdate}|${level:uppercase=true}|${message} ${exception:format=tostring}"}
        config.AddRule(NLog.LogLevel.Info, NLog.LogLevel.Fatal, target)
        NLog.LogManager.Configuration = config
    End Sub
End Module
