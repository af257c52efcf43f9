/*
 * Exercises the Zip helpers on throwaway containers in the temp folder. Each test makes its own
 * container, opens it with Zip.Open and, where persistence matters, reopens it after the first
 * handle is disposed. Together the tests fix these rules: replacing an entry keeps a single entry
 * with the new bytes, names match regardless of case, a folder is found with or without its
 * trailing slash, and missing entries and an existing container are refused.
 */
using System;
using System.IO;
using System.Text;
using ICSharpCode.SharpZipLib.Zip;
using Xunit;
using ZipFunctions;

public class ZipTests
{
    private static string NewContainer()
    {
        // A fresh GUID per call keeps tests from sharing a container. Create with false must
        // succeed on the new path, and the first test shows the container it writes already holds
        // an "init/" folder.
        string file = Path.Combine(Path.GetTempPath(), "zipfunctions-" + Guid.NewGuid().ToString("N") + ".zip");
        Assert.True(Zip.Create(file, false));
        return file;
    }

    [Fact]
    public void AddReplaceExtract_KeepsOneEntryWithTheNewContent()
    {
        string file = NewContainer();
        using (ZipFile zip = Zip.Open(file))
        {
            Assert.True(Zip.FolderExists(zip, "init/"));
            Zip.CreateFolderEntry(zip, "data");
            Assert.True(Zip.AddEntryBytes(zip, "data/a.txt", DateTime.Now, Encoding.UTF8.GetBytes("eins")));
            // The same name is added a second time, so the reopened container must hold only this
            // newer content.
            Assert.True(Zip.AddEntryBytes(zip, "data/a.txt", DateTime.Now, Encoding.UTF8.GetBytes("zwei")));
        }

        // Reopening checks that the changes outlived the first handle.
        using (ZipFile zip = Zip.Open(file))
        {
            Assert.Single(Zip.GetFolderEntries(zip, "data/"));
            Assert.True(Zip.EntryExists(zip, "DATA/A.TXT"));
            Assert.Equal("zwei", Zip.ExtractEntryString(zip, "data/a.txt"));
            using (StreamReader reader = Zip.ExtractEntryStream(zip, "data/a.txt"))
                Assert.Equal("zwei", reader.ReadToEnd());
            Zip.DeleteEntry(zip, "data/a.txt");
            Assert.False(Zip.EntryExists(zip, "data/a.txt"));
        }
    }

    [Fact]
    public void FolderCreatedWithoutSlash_IsFoundAndNotAddedAgain()
    {
        string file = NewContainer();
        using (ZipFile zip = Zip.Open(file))
        {
            Assert.True(Zip.FolderExists(zip, "init"));
            Zip.CreateFolderEntry(zip, "init");
            Assert.Equal(1, zip.Count);
        }
    }

    [Fact]
    public void MissingEntriesAndExistingContainers_AreRefused()
    {
        string file = NewContainer();
        // Create refuses a path that already exists by returning false.
        Assert.False(Zip.Create(file, false));
        using (ZipFile zip = Zip.Open(file))
        {
            // Each accessor throws the plain Exception type for an absent name. Assert.Throws
            // demands that exact type, not a subclass.
            Assert.Throws<Exception>(() => Zip.ExtractEntryBytes(zip, "fehlt.txt"));
            Assert.Throws<Exception>(() => Zip.ExtractEntryStream(zip, "fehlt.txt"));
            Assert.Throws<Exception>(() => Zip.DeleteEntry(zip, "fehlt.txt"));
        }
    }
}
