/*
 * Wraps a DotNetZip ZipFile as a BaseZipFile. Open loads the archive with UTF-8 names, and the
 * editing methods change only the in-memory ZipFile and set mbChanged. Close writes those changes
 * with one Save, and the read methods call SavePending first so a pending change reaches the file
 * before any entry is extracted. Lookups walk moZip.Entries and compare names ordinally, ignoring
 * case. Every method except Open, Create and Close uses moZip, which is null until Open succeeds.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using Ionic.Zip;

namespace AEZip
{
    /// <summary>
    /// Zip file over DotNetZip: changes are kept in memory and written in one go when the file is closed.
    /// </summary>
    public class ProDotNetZipFile : BaseZipFile
    {
        /// <summary>
        /// The open archive; null before Open and after Close.
        /// </summary>
        private ZipFile moZip;
        /// <summary>
        /// Set by each change to moZip and cleared by each Save, whether through Close or
        /// SavePending.
        /// </summary>
        private bool mbChanged;

        public override void Open(string psZipFilename, string psPassword)
        {
            // Closing first saves and releases any archive already open, so one instance holds one
            // file at a time.
            Close();
            moZip = ZipFile.Read(psZipFilename, new ReadOptions { Encoding = Encoding.UTF8 });
            // Names are read as UTF-8, and written as UTF-8 wherever the default encoding cannot
            // hold them.
            moZip.AlternateEncoding = Encoding.UTF8;
            moZip.AlternateEncodingUsage = ZipOption.AsNecessary;
            // An empty password means no password is set.
            if (psPassword != "") moZip.Password = psPassword;
            mbChanged = false;
        }

        public override bool Create(string psFQContainerFilename, bool pbOverwrite, string psPassword)
        {
            // Create writes a separate archive and leaves moZip as it is, so the new file still
            // needs Open.
            if (string.IsNullOrWhiteSpace(psFQContainerFilename)) return false;
            if (File.Exists(psFQContainerFilename) && !pbOverwrite) return false;
            using (var loZip = new ZipFile(Encoding.UTF8))
            {
                if (psPassword != "") loZip.Password = psPassword;
                // One folder entry, so the new archive is never empty (as in the SharpZipLib engine).
                loZip.AddDirectoryByName("init");
                loZip.Save(psFQContainerFilename);
            }
            return true;
        }

        public override void Close()
        {
            if (moZip != null)
            {
                try
                {
                    // The dispose and reset in finally run even when Save throws, so a failed save
                    // drops the pending changes and leaves no archive open.
                    if (mbChanged) moZip.Save();
                }
                finally
                {
                    moZip.Dispose();
                    moZip = null;
                    mbChanged = false;
                }
            }
        }

        // DotNetZip reads entries only from the saved file, so pending changes are written before a read.
        private void SavePending()
        {
            if (mbChanged) moZip.Save();
            mbChanged = false;
        }

        private ZipEntry FindFileEntry(string psFQFilename)
        {
            foreach (ZipEntry e in moZip.Entries)
            {
                // Only file entries match here, so DeleteEntry and the extract methods never act
                // on a folder entry.
                if (!e.IsDirectory && e.FileName.Equals(psFQFilename, StringComparison.OrdinalIgnoreCase)) return e;
            }
            return null;
        }

        public override bool EntryExists(string psFQFilename)
        {
            foreach (ZipEntry e in moZip.Entries)
            {
                // Unlike FindFileEntry, this also matches folder entries, whose names end with
                // "/", so "docs/" is found but "docs" is not.
                if (e.FileName.Equals(psFQFilename, StringComparison.OrdinalIgnoreCase)) return true;
            }
            return false;
        }

        public override bool FolderExists(string psFolderPath)
        {
            foreach (ZipEntry e in moZip.Entries)
            {
                // Trailing slashes are stripped on both sides, so "docs" and "docs/" find the same
                // folder.
                if (e.IsDirectory && e.FileName.TrimEnd('/').Equals(psFolderPath.TrimEnd('/'), StringComparison.OrdinalIgnoreCase)) return true;
            }
            return false;
        }

        public override void CreateFolderEntry(string psFolderPath)
        {
            if (!FolderExists(psFolderPath))
            {
                moZip.AddDirectoryByName(psFolderPath);
                mbChanged = true;
            }
        }

        public override void DeleteEntry(string psFQFilename)
        {
            ZipEntry loEntry = FindFileEntry(psFQFilename);
            if (loEntry == null) throw new Exception("Entry '" + psFQFilename + "' not found");
            moZip.RemoveEntry(loEntry);
            mbChanged = true;
        }

        public override bool AddEntryBytes(string psFQFilename, DateTime pdTimestamp, byte[] pbContent)
        {
            // An existing entry of the same name is replaced.
            ZipEntry loOld = FindFileEntry(psFQFilename);
            // The match ignores case, so adding "A.txt" over "a.txt" replaces the old entry and
            // the new entry takes the new spelling.
            if (loOld != null) moZip.RemoveEntry(loOld);
            ZipEntry loEntry = moZip.AddEntry(psFQFilename, pbContent);
            loEntry.LastModified = pdTimestamp;
            mbChanged = true;
            return true;
        }

        public override byte[] ExtractEntryBytes(string psFQFilename)
        {
            ZipEntry loEntry = FindFileEntry(psFQFilename);
            if (loEntry == null) throw new Exception("file '" + psFQFilename + "' not found");
            SavePending();
            using (var ms = new MemoryStream())
            {
                loEntry.Extract(ms);
                return ms.ToArray();
            }
        }

        public override StreamReader ExtractEntryStream(string psFQFilename)
        {
            ZipEntry loEntry = FindFileEntry(psFQFilename);
            if (loEntry == null) throw new Exception("file '" + psFQFilename + "' not found");
            SavePending();
            // The reader depends on the zip staying open; the caller disposes it.
            return new StreamReader(loEntry.OpenReader());
        }

        public override List<string> GetFileEntryNames()
        {
            var loNames = new List<string>();
            foreach (ZipEntry e in moZip.Entries)
            {
                // Names come back as stored, with their folder path, in the archive's entry order.
                if (!e.IsDirectory) loNames.Add(e.FileName);
            }
            return loNames;
        }
    }
}
