/*
 * Tests that the two zip engines, SharpZipLibFile and ProDotNetZipFile, both used as BaseZipFile,
 * write, replace, read and delete entries alike and read each other's archives. They also check
 * that the ZipIntegrity seal reports added and removed entries and refuses another key or edited
 * seal text. Each test instance gets its own temp folder: the constructor creates it and Dispose
 * deletes it with all contents.
 */
using System;
using System.IO;
using System.Text;
using AEZip;
using Xunit;

public class ZipFileTests : IDisposable
{
    /// <summary>
    /// A new GUID per instance gives every test, which xUnit runs on a new instance, a folder of
    /// its own.
    /// </summary>
    private readonly string _Dir = Path.Combine(Path.GetTempPath(), "aezip-" + Guid.NewGuid().ToString("N"));

    public ZipFileTests() { Directory.CreateDirectory(_Dir); }
    public void Dispose() { Directory.Delete(_Dir, true); }

    /// <summary>
    /// 0 picks SharpZipLibFile and any other value ProDotNetZipFile, so for 0 and 1 the expression
    /// 1 - piEngine gives the other engine.
    /// </summary>
    private static BaseZipFile Engine(int piEngine)
    {
        return piEngine == 0 ? new SharpZipLibFile() : new ProDotNetZipFile();
    }

    private static byte[] Utf8(string s) { return Encoding.UTF8.GetBytes(s); }

    [Theory]
    [InlineData(0)]
    [InlineData(1)]
    public void Engines_write_replace_read_and_delete_entries_alike(int piEngine)
    {
        string lsFile = Path.Combine(_Dir, "c.zip");
        Assert.True(Engine(piEngine).Create(lsFile, false, ""));
        // A second Create on a path that the first call already created must give false.
        Assert.False(Engine(piEngine).Create(lsFile, false, ""));
        using (BaseZipFile loZip = Engine(piEngine))
        {
            loZip.Open(lsFile, "");
            loZip.CreateFolderEntry("Data/AE/");
            Assert.True(loZip.AddEntryBytes("Data/AE/a.xml", DateTime.Now, Utf8("eins")));
            // Adding under a name that is already present replaces the entry, so the read gives
            // the second text; the umlauts check that the text round-trips as UTF-8.
            Assert.True(loZip.AddEntryBytes("Data/AE/a.xml", DateTime.Now, Utf8("zwei äöü")));
            Assert.Equal("zwei äöü", loZip.ExtractEntryString("Data/AE/a.xml"));
        }

        // The other engine reads what this one wrote.
        using (BaseZipFile loZip = Engine(1 - piEngine))
        {
            loZip.Open(lsFile, "");
            Assert.True(loZip.FolderExists("Data/AE/"));
            // Lookups ignore case: the upper-case name here and the lower-case name at the extract
            // both find "Data/AE/a.xml".
            Assert.True(loZip.EntryExists("DATA/AE/A.XML"));
            // Only file entries are listed, not the folder entry "Data/AE/", and the name keeps
            // the case it was written with.
            Assert.Equal(new[] { "Data/AE/a.xml" }, loZip.GetFileEntryNames());
            using (StreamReader loReader = loZip.ExtractEntryStream("data/ae/a.xml"))
                Assert.Equal("zwei äöü", loReader.ReadToEnd());
            loZip.DeleteEntry("Data/AE/a.xml");
            Assert.False(loZip.EntryExists("Data/AE/a.xml"));
            // Assert.Throws needs exactly Exception, not a subclass, for both extracting and
            // deleting a name that is gone.
            Assert.Throws<Exception>(() => loZip.ExtractEntryBytes("Data/AE/a.xml"));
            Assert.Throws<Exception>(() => loZip.DeleteEntry("Data/AE/a.xml"));
        }
    }

    [Fact]
    public void Seal_names_added_and_removed_entries_and_refuses_another_key_or_a_changed_seal()
    {
        string lsFile = Path.Combine(_Dir, "s.zip");
        // The two keys differ only in their first byte.
        byte[] laKey = new byte[32], laOtherKey = new byte[32];
        laOtherKey[0] = 1;
        new ProDotNetZipFile().Create(lsFile, true, "");
        using (BaseZipFile loZip = new SharpZipLibFile())
        {
            loZip.Open(lsFile, "");
            // An archive that was never sealed gives SealMissing, not SealInvalid.
            Assert.Equal(IntegrityStatus.SealMissing, ZipIntegrity.Verify(loZip, laKey).Status);
            loZip.AddEntryBytes("a.txt", DateTime.Now, Utf8("a"));
            ZipIntegrity.Seal(loZip, laKey, "pruefer");
            Assert.True(ZipIntegrity.HasSeal(loZip));
            Assert.Equal(IntegrityStatus.Valid, ZipIntegrity.Verify(loZip, laKey).Status);
            // A different key gives SealDamaged, the same status as edited seal text at the end.
            Assert.Equal(IntegrityStatus.SealDamaged, ZipIntegrity.Verify(loZip, laOtherKey).Status);

            loZip.DeleteEntry("a.txt");
            loZip.AddEntryBytes("b.txt", DateTime.Now, Utf8("b"));
            IntegrityResult loResult = ZipIntegrity.Verify(loZip, laKey);
            // After the changes the status is SealInvalid, and Reason lists each name with German
            // markers for removed and added entries, joined by ", ".
            Assert.Equal(IntegrityStatus.SealInvalid, loResult.Status);
            Assert.Equal("a.txt (entfernt), b.txt (hinzugefügt)", loResult.Reason);

            // A seal re-written to match the changed entries, without the key, is refused.
            string lsSeal = loZip.ExtractEntryString(ZipIntegrity.SealEntryName).Replace("\"a.txt\"", "\"b.txt\"");
            // Writing under SealEntryName replaces the seal entry, since AddEntryBytes over an
            // existing name replaces it.
            loZip.AddEntryBytes(ZipIntegrity.SealEntryName, DateTime.Now, Utf8(lsSeal));
            Assert.Equal(IntegrityStatus.SealDamaged, ZipIntegrity.Verify(loZip, laKey).Status);

            ZipIntegrity.RemoveSeal(loZip);
            Assert.False(ZipIntegrity.HasSeal(loZip));
        }
    }
}
