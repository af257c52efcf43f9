using System;
using System.Collections.Generic;
using System.IO;

namespace AEZip
{
    /// <summary>
    /// One zip file, opened or created by path. The engines behind it (SharpZipLib, DotNetZip) give the same
    /// answers: names are found regardless of case, folder entries end with "/", a missing entry throws.
    /// </summary>
    public abstract class BaseZipFile : IDisposable
    {
        /// <summary>Opens an existing zip; an empty password means none.</summary>
        public abstract void Open(string psZipFilename, string psPassword);

        /// <summary>Creates a new zip file and closes it again. False when the name is blank, or the file exists
        /// and pbOverwrite is false.</summary>
        public abstract bool Create(string psFQContainerFilename, bool pbOverwrite, string psPassword);

        /// <summary>Writes pending changes and releases the file.</summary>
        public abstract void Close();

        public abstract bool EntryExists(string psFQFilename);
        public abstract bool FolderExists(string psFolderPath);
        public abstract void CreateFolderEntry(string psFolderPath);
        public abstract void DeleteEntry(string psFQFilename);
        public abstract bool AddEntryBytes(string psFQFilename, DateTime pdTimestamp, byte[] pbContent);
        public abstract byte[] ExtractEntryBytes(string psFQFilename);
        public abstract StreamReader ExtractEntryStream(string psFQFilename);

        /// <summary>Names of all file entries (no folder entries).</summary>
        public abstract List<string> GetFileEntryNames();

        public string ExtractEntryString(string psFQFilename)
        {
            return System.Text.Encoding.UTF8.GetString(ExtractEntryBytes(psFQFilename));
        }

        public void Dispose()
        {
            Close();
        }
    }
}
