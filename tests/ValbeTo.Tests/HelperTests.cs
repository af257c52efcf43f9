/*
 * Tests the ValbeTo helpers: XML serialization round trips, string cropping and formatting, MD5
 * hashing, lightening and darkening colours with a screen sample, and method tracing to NLog. Most
 * tests call static helpers with fixed inputs and compare exact outputs. The colour test shows a
 * borderless red form and moves the real cursor onto it, so it needs a desktop session.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using NLog;
using NLog.Config;
using NLog.Targets;
using ValbeTo;
using Xunit;

public class HelperTests
{
    [Fact]
    public void XmlFunctions_RoundTripThroughStringAndFile()
    {
        // The display name holds characters that XML must escape, to check that they survive the
        // round trip.
        var loCmd = new CommandDefinition { DisplayName = "Öffnen & <prüfen>", ParameterWhiteList = new List<string> { "a", "b" } };

        string lsXml = XMLFunctions.ObjectToString(loCmd);
        Assert.Equal("Öffnen & <prüfen>", XMLFunctions.StringToObject<CommandDefinition>(lsXml).DisplayName);
        Assert.Equal(new[] { "a", "b" }, ((CommandDefinition)XMLFunctions.StringToObject(lsXml, typeof(CommandDefinition))).ParameterWhiteList);
        // An empty string gives null rather than an exception.
        Assert.Null(XMLFunctions.StringToObject("", typeof(CommandDefinition)));

        string lsFile = Path.Combine(Path.GetTempPath(), "valbeto_" + Guid.NewGuid().ToString("N") + ".xml");
        XMLFunctions.ObjectToFile(lsFile, loCmd);
        // Program was never set on the command, yet it reads back as notepad.exe, so that is its
        // default value.
        Assert.Equal("notepad.exe", ((CommandDefinition)XMLFunctions.FileToObject(lsFile, typeof(CommandDefinition))).Program);

        // U+0001 is not allowed in XML 1.0: it is removed, and the unchanged string fails the
        // check.
        Assert.Equal("ab", XMLFunctions.RemoveInvalidXmlChars("a\u0001b"));
        Assert.False(XMLFunctions.IsValidXmlString("a\u0001b"));
    }

    [Fact]
    public void StringFunctions_CropShortcutsAndPaths()
    {
        // A single & marks a shortcut and is dropped; a doubled && stands for one literal &.
        Assert.Equal("Save & Exit", StringFunctions.ShortcutText2Text("&Save && Exit"));
        Assert.Equal("1\n2\n...", StringFunctions.TextCrop("1\n\n2\n3\n4", 100, 2));
        // With a limit of 3, 'abcdef' keeps three characters plus '...'.
        Assert.Equal("abc...", StringFunctions.TextCrop("abcdef", 3));
        // Removing more characters than the string holds gives an empty string, not an exception.
        Assert.Equal("", StringFunctions.Strings_RemoveFirstChar("abc", 5));
        Assert.Equal("ab", StringFunctions.Strings_RemoveLastChar("abc"));
        string lsDir = @"C:\App";
        // checkBackslash adds the trailing backslash to the variable in place.
        StringFunctions.checkBackslash(ref lsDir);
        Assert.Equal(@"C:\App\", lsDir);
        // 7200 comes out as 2 hours ('Std.') and 0.5 as 500 ms, so the input is in seconds.
        Assert.Equal("2 Std.", StringFunctions.ToTimeNotation(7200));
        Assert.Equal("500 ms", StringFunctions.ToTimeNotation(0.5m));
        // 12000 = 12 × 1000 selects the 'k' suffix from the second array.
        Assert.Equal("12k", StringFunctions.ToLog10Notation(12000, new[] { "", "m" }, new[] { "", "k", "M" }));
    }

    [Fact]
    public void MD5Hash_GivesLowercaseHex_AndNullForEmpty()
    {
        // The known MD5 of 'abc' comes out in lowercase hex; an empty input gives null.
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", new MD5Hash("abc").Value);
        Assert.Null(MD5Hash.computeHash(""));
    }

    [Fact]
    public void ColorFunctions_LightenDarken_AndColourUnderTheCursor()
    {
        // Lighten keeps alpha 10 and moves each channel 80% of the way to 255: 100 + 0.8·155 =
        // 224, 0 + 0.8·255 = 204, and 255 stays.
        Assert.Equal(Color.FromArgb(10, 224, 255, 204), ColorFunctions.Lighten(Color.FromArgb(10, 100, 255, 0)));
        // Darken by 80 keeps 20% of each channel (200 to 40, 100 to 20), with full alpha.
        Assert.Equal(Color.FromArgb(255, 40, 0, 20), ColorFunctions.Darken(Color.FromArgb(200, 0, 100), 80));

        using (var loForm = new Form { BackColor = Color.Red, StartPosition = FormStartPosition.Manual, Location = new Point(50, 50), Size = new Size(200, 200), FormBorderStyle = FormBorderStyle.None })
        {
            loForm.Show();
            // The form gets about 400 ms of message pumping to paint before the screen under the
            // cursor is sampled.
            for (int i = 0; i < 20; i++) { Application.DoEvents(); System.Threading.Thread.Sleep(20); }
            Cursor.Position = loForm.PointToScreen(new Point(100, 100));

            Assert.Equal(Color.Red.ToArgb(), ColorFunctions.GetColorUnderMouseCursor().ToArgb());
        }
    }

    [Fact]
    public void Logging_TracesEnterAndExit_OnlyWhenActivated()
    {
        var loMem = new MemoryTarget("mem") { Layout = "${logger}|${message}" };
        var loConfig = new LoggingConfiguration();
        loConfig.AddRule(LogLevel.Trace, LogLevel.Fatal, loMem, "AE");
        LogManager.Configuration = loConfig;

        // Before activation no trace line is written; the helpers log to the logger named AE,
        // which the rule sends to memory.
        Logging.TraceEnterMethods();
        Logging.ActivateMethodTrace = true;
        try
        {
            Logging.TraceEnterMethods();
            Logging.TraceLeaveMethods();
        }
        finally
        {
            Logging.ActivateMethodTrace = false;
        }

        Assert.Equal(new[] { "AE|HelperTests.Logging_TracesEnterAndExit_OnlyWhenActivated.ENTER",
                             "AE|HelperTests.Logging_TracesEnterAndExit_OnlyWhenActivated.EXIT" }, loMem.Logs);
    }
}
