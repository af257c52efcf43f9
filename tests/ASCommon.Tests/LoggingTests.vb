Imports NLog
Imports NLog.Config
Imports NLog.Targets
Imports Xunit

Public Class LoggingTests

    ''' <summary>
    ''' Rule "trace" sends logger "AST" from Trace up to the memory target as "logger|message". Rule
    ''' "main" sends every logger from Info up to the file.
    ''' </summary>
    Private Const MS_Config As String =
        "<nlog><targets>" &
        "<target name='logfile' type='File' fileName='/tmp/ascommon-tests.log'/>" &
        "<target name='mem' type='Memory' layout='${logger}|${message}'/>" &
        "</targets><rules>" &
        "<logger name='AST' minlevel='Trace' writeTo='mem' ruleName='trace'/>" &
        "<logger name='*' minlevel='Info' writeTo='logfile' ruleName='main'/>" &
        "</rules></nlog>"

    <Fact>
    Public Sub NLogConfig_IsRead_AndDebugSwitchesOnAndOff()
        ' LogManager.Configuration is process-wide, so each test installs its own configuration
        ' rather than relying on another test's.
        LogManager.Configuration = XmlLoggingConfiguration.CreateFromXmlString(MS_Config)

        ' The lookup finds "logfile" from "LOGFILE", so target names are matched without regard to
        ' case. An unknown name gives "".
        Assert.Equal("/tmp/ascommon-tests.log", Logging.GetNLogFilename("LOGFILE"))
        Assert.Equal("", Logging.GetNLogFilename("missing"))
        Assert.Equal("Info", Logging.GetMinNLogLevel("main"))
        Assert.Equal("", Logging.GetMinNLogLevel("missing"))

        ' The return value is the rule's new minimum level: on lowers "main" to Debug, off
        ' restores Info.
        Assert.Equal("Debug", Logging.SwitchDebugNLogLevel("main", True))
        Assert.Equal("Debug", Logging.GetMinNLogLevel("main"))
        Assert.Equal("Info", Logging.SwitchDebugNLogLevel("main", False))
        Assert.Equal("Info", Logging.GetMinNLogLevel("main"))
    End Sub

    <Fact>
    Public Sub MethodTrace_WritesEnterAndExit_OnlyWhenActivated()
        LogManager.Configuration = XmlLoggingConfiguration.CreateFromXmlString(MS_Config)
        Dim loMem = LogManager.Configuration.FindTargetByName(Of MemoryTarget)("mem")

        Logging.TraceEnterMethods(Me)
        Assert.Empty(loMem.Logs)

        ' The global switch is reset in Finally so a failure cannot leave tracing on for other
        ' tests.
        ConfigSettings.ActivateMethodTrace = True
        Try
            Logging.TraceEnterMethods(Me, "p")
            Logging.TraceLeaveMethods(Me)
        Finally
            ConfigSettings.ActivateMethodTrace = False
        End Try

        ' Both lines go to logger "AST" with type, method and "ENTER"/"EXIT" followed by the
        ' arguments. Without arguments, only a trailing space remains.
        Assert.Equal({"AST|ASCommon.Tests.LoggingTests.MethodTrace_WritesEnterAndExit_OnlyWhenActivated.ENTER p",
                      "AST|ASCommon.Tests.LoggingTests.MethodTrace_WritesEnterAndExit_OnlyWhenActivated.EXIT "}, loMem.Logs)
    End Sub

End Class
