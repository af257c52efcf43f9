/*
 * Checks the Logging helpers against an NLog configuration read from an XML string. A File target
 * with the rule 'main' serves the log file name and levels; a Memory target fed by the 'AMT'
 * logger collects method traces. Each test sets LogManager.Configuration itself before calling the
 * helpers.
 */
using NLog;
using NLog.Config;
using NLog.Targets;
using RenviVik;
using Xunit;

public class LoggingTests
{
    /// <summary>
    /// The 'trace' rule sends every level of AMT to memory; 'main' starts at Info, so the switch to
    /// Debug and back can be seen.
    /// </summary>
    const string Config =
        "<nlog><targets>" +
        "<target name='logfile' type='File' fileName='/tmp/renvivik-tests.log'/>" +
        "<target name='mem' type='Memory' layout='${logger}|${message}'/>" +
        "</targets><rules>" +
        "<logger name='AMT' minlevel='Trace' writeTo='mem' ruleName='trace'/>" +
        "<logger name='*' minlevel='Info' writeTo='logfile' ruleName='main'/>" +
        "</rules></nlog>";

    [Fact]
    public void LogFileAndLevels_AreReadFromTheConfig_AndDebugSwitches()
    {
        LogManager.Configuration = XmlLoggingConfiguration.CreateFromXmlString(Config);

        Assert.Equal("/tmp/renvivik-tests.log", Logging.GetLogFilename("logfile"));
        // Unknown target or rule names give an empty string rather than an exception.
        Assert.Equal("", Logging.GetLogFilename("missing"));
        Assert.Equal("Info", Logging.GetMinLogLevel("main"));
        Assert.Equal("Debug", Logging.SwitchLogLevel("main", true));
        Assert.Equal("Debug", Logging.GetMinLogLevel("main"));
        Assert.Equal("Info", Logging.SwitchLogLevel("main", false));
        Assert.Equal("", Logging.SwitchLogLevel("missing", true));
    }

    [Fact]
    public void MethodTrace_WritesEnterAndExit_OnlyWhenActivated()
    {
        LogManager.Configuration = XmlLoggingConfiguration.CreateFromXmlString(Config);
        var loMem = LogManager.Configuration.FindTargetByName<MemoryTarget>("mem");

        // Called before tracing is switched on, so it must write nothing; the asserted list holds
        // only the two later calls.
        Logging.TraceEnterMethods(this);
        Logging.ActivateMethodTrace = true;
        try
        {
            Logging.TraceEnterMethods(this, "p");
            Logging.TraceLeaveMethods(this);
        }
        finally
        {
            Logging.ActivateMethodTrace = false;
        }

        // Each line is the logger name, a bar, then class.method with ENTER and the given
        // parameter text, or EXIT with a trailing space.
        Assert.Equal(new[] { "AMT|LoggingTests.MethodTrace_WritesEnterAndExit_OnlyWhenActivated.ENTER p",
                             "AMT|LoggingTests.MethodTrace_WritesEnterAndExit_OnlyWhenActivated.EXIT " }, loMem.Logs);
    }
}
