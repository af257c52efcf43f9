/*
 * Tests the dorvitec SharpZip helpers through a real round trip. A temp log folder is zipped into
 * memory with a file filter and written to disk. The archive is then unzipped whole, searched for
 * one entry, or used as a container that is edited and reloaded. Every path lies below its own
 * GUID directory, so runs do not see each other's files.
 */
using System;
using System.IO;
using System.Text;
using dorvitec;
using ICSharpCode.SharpZipLib.Zip;
using Xunit;

public class SharpZipTests
{
    /// <summary>
    /// Each call gets its own GUID parent. ZipLogFolder relies on that parent to place logs.zip
    /// beside the logs folder.
    /// </summary>
    private static string NewFolder(string name) =>
        Path.Combine(Path.GetTempPath(), "dorvitec-" + Guid.NewGuid().ToString("N"), name);

    // Zips a log folder as frmMaintenance / ReceiveZippedLogFiles do, writes it to disk.
    private static string ZipLogFolder()
    {
        string logs = NewFolder("logs");
        Directory.CreateDirectory(Path.Combine(logs, "sub"));
        File.WriteAllText(Path.Combine(logs, "a.log"), "A");
        File.WriteAllText(Path.Combine(logs, "sub", "b.log"), "B");
        File.WriteAllText(Path.Combine(logs, "sub", "c.txt"), "C");
        var zipped = new MemoryStream();
        // The "*.log" filter leaves c.txt out, so the archive holds a.log and sub/b.log. Entry
        // names keep the subfolder with a forward slash, as the later lookup returning "sub/b.log"
        // shows.
        SharpZip.GetZippedMemoryStream(logs, zipped, null, "*.log", UseZip64.On);
        string zipFile = Path.Combine(Path.GetDirectoryName(logs), "logs.zip");
        File.WriteAllBytes(zipFile, zipped.ToArray());
        return zipFile;
    }

    [Fact]
    public void ZippedFolder_UnzipsIntoSubFolders()
    {
        string zipFile = ZipLogFolder();
        string target = NewFolder("out");

        Assert.True(SharpZip.Unzip(zipFile, target));

        Assert.Equal("A", File.ReadAllText(Path.Combine(target, "a.log")));
        Assert.Equal("B", File.ReadAllText(Path.Combine(target, "sub", "b.log")));
        // c.txt was filtered out when zipping, so only the two log files come back, with the
        // subfolder restored.
        Assert.False(File.Exists(Path.Combine(target, "sub", "c.txt")));
        Assert.Equal(2, Directory.GetFiles(target, "*", SearchOption.AllDirectories).Length);
    }

    [Fact]
    public void UnzipFileEntry_Flattened_FindsEntryByItsEnd()
    {
        string zipFile = ZipLogFolder();
        string target = Directory.CreateDirectory(NewFolder("update")).FullName;

        // The search ignores case and matches the end of the entry name. It returns the full
        // stored path, or null when nothing matches.
        string entry = SharpZip.FindEntryAndReturnPath(zipFile, "B.LOG");
        Assert.Equal("sub/b.log", entry);
        // Passing true flattens the entry, dropping "sub", so the file lands directly in the
        // target folder.
        Assert.True(SharpZip.UnzipFileEntry(zipFile, entry, target, true, ""));

        Assert.Equal(new[] { Path.Combine(target, "b.log") }, Directory.GetFiles(target));
        Assert.Null(SharpZip.FindEntryAndReturnPath(zipFile, "fehlt.exe"));
    }

    [Fact]
    public void AddEntryBytes_OverwritesEntryInContainer()
    {
        string zipFile = NewFolder("history.zip");
        Directory.CreateDirectory(Path.GetDirectoryName(zipFile));
        using (ZipFile zip = SharpZip.CreateAndLoad(zipFile))
        {
            SharpZip.AddEntryBytes(zip, "history/log.csv", Encoding.UTF8.GetBytes("1;eins"));
            // Adding under the same name replaces the entry, and an upper-case lookup still finds
            // that single entry.
            SharpZip.AddEntryBytes(zip, "history/log.csv", Encoding.UTF8.GetBytes("2;zwei"));
        }
        using (ZipFile zip = SharpZip.LoadFile(zipFile))
        {
            ZipEntry entry = SharpZip.GetEntry(zip, "HISTORY/LOG.CSV");
            Assert.Equal("2;zwei", new StreamReader(SharpZip.ExtractEntryMemoryStream(zip, entry)).ReadToEnd());
            Assert.Single(SharpZip.GetFolderEntries(zip, "HISTORY/"));
        }
    }
}
