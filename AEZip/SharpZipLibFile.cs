/*
 * Adapts ZipFunctions.Zip to BaseZipFile. moZip holds the SharpZipLib ZipFile that Zip.Open
 * returns, and every other member passes it, with the caller's arguments, to the matching Zip
 * function.
 */
using System;
using System.Collections.Generic;
using System.IO;
using ICSharpCode.SharpZipLib.Zip;
using ZipFunctions;

namespace AEZip
{
    /// <summary>
    /// Zip file over SharpZipLib: every operation hands on to ZipFunctions.Zip; each change is committed to
    /// the file at once.
    /// </summary>
    public class SharpZipLibFile : BaseZipFile
    {
        /// <summary>
        /// Null before Open and after Close; members other than Open, Create and Close hand it to
        /// Zip as it is.
        /// </summary>
        private ZipFile moZip;

        public override void Open(string psZipFilename, string psPassword)
        {
            // Closing first releases any archive already open, so one instance holds one file at a
            // time.
            Close();
            moZip = Zip.Open(psZipFilename, psPassword);
        }

        /// <summary>
        /// Works on a separate file and leaves moZip as it is, so the new file still needs Open.
        /// </summary>
        public override bool Create(string psFQContainerFilename, bool pbOverwrite, string psPassword)
        {
            return Zip.Create(psFQContainerFilename, pbOverwrite, psPassword);
        }

        public override void Close()
        {
            if (moZip != null) moZip.Close();
            moZip = null;
        }

        public override bool EntryExists(string psFQFilename) { return Zip.EntryExists(moZip, psFQFilename); }
        public override bool FolderExists(string psFolderPath) { return Zip.FolderExists(moZip, psFolderPath); }
        public override void CreateFolderEntry(string psFolderPath) { Zip.CreateFolderEntry(moZip, psFolderPath); }
        public override void DeleteEntry(string psFQFilename) { Zip.DeleteEntry(moZip, psFQFilename); }

        public override bool AddEntryBytes(string psFQFilename, DateTime pdTimestamp, byte[] pbContent)
        {
            return Zip.AddEntryBytes(moZip, psFQFilename, pdTimestamp, pbContent);
        }

        public override byte[] ExtractEntryBytes(string psFQFilename) { return Zip.ExtractEntryBytes(moZip, psFQFilename); }
        public override StreamReader ExtractEntryStream(string psFQFilename) { return Zip.ExtractEntryStream(moZip, psFQFilename); }

        public override List<string> GetFileEntryNames()
        {
            var loNames = new List<string>();
            // The list is built from the entries Zip.GetFolderEntries returns for the folder "":
            // folder entries are dropped, and each remaining entry gives its Name.
            foreach (ZipEntry e in Zip.GetFolderEntries(moZip, ""))
            {
                if (!e.IsDirectory) loNames.Add(e.Name);
            }
            return loNames;
        }
    }
}
