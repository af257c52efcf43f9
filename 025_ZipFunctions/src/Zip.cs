/*
 * Static helpers over SharpZipLib's ZipFile that create or open an archive, test for folder and
 * file entries, add byte content, delete entries and read entries back as bytes, text or a reader.
 * Callers get a ZipFile from Open, or make a new archive file with Create, and pass that ZipFile
 * to the other methods. Every method here that changes an archive wraps its change in its own
 * BeginUpdate/CommitUpdate pair, so each call is written out before it returns. Name matching is
 * case-insensitive throughout, and the read methods throw when EntryExists finds no such name.
 */
using ICSharpCode.SharpZipLib.Core;
using ICSharpCode.SharpZipLib.Zip;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace ZipFunctions
{
    public sealed class Zip
    {
        /// <summary>
        /// The password is assigned only when it differs from the empty default, so omitting it
        /// opens the archive without one.
        /// </summary>
        public static ZipFile Open(string psZipFilename, string psPassword = "")
        {
            ZipFile r = new ZipFile(psZipFilename);
            if (psPassword != "") r.Password  = psPassword;
            return r;
        }
        /// <summary>
        /// Scans every entry in order and stops at the first directory match; for example a stored
        /// "Docs/" matches a request for "docs" or "DOCS/".
        /// </summary>
        public static bool FolderExists(ZipFile poZip, string psFolderPath)
        {
            bool r = false;
            r = false;
            foreach (ZipEntry e in poZip )
            {
                if (e.IsDirectory)
                {
                    // The comparison ignores case and a trailing slash.
                    if (e.Name.TrimEnd('/').ToUpper().Equals(psFolderPath.TrimEnd('/').ToUpper()))
                    {
                        r = true;
                        break;
                    }
                }
            }
            return r;
        }
        public static void CreateFolderEntry(ZipFile poZip, string psFolderPath)
        {
            if (FolderExists(poZip, psFolderPath) == false)
            {
                poZip.BeginUpdate();
                // Folder entries are stored with a trailing slash; FolderExists finds them with or
                // without it.
                poZip.AddDirectory(psFolderPath + "/");
                poZip.CommitUpdate();
            }
        }
        /// <summary>
        /// Returns every entry, files and folders at any depth, whose upper-cased name starts with
        /// the upper-cased path, minus one whose name equals it exactly. With "docs/" this returns
        /// "Docs/a.txt" and "Docs/sub/" but not "Docs/" itself. The prefix is used as given, so
        /// without the slash "docs" also matches "Docs/" and "docs2/x".
        /// </summary>
        public static List<ZipEntry> GetFolderEntries(ZipFile poZip, string psFolderPath) 
        {
            List<ZipEntry> r = null;
            string sFolderUpper = psFolderPath.ToUpper();
            r = new List<ZipEntry>();
            foreach (ZipEntry e in poZip)
            {
                if (e.Name.ToUpper().StartsWith(sFolderUpper) && (!e.Name.ToUpper().Equals(sFolderUpper)))
                {
                    r.Add(e);
                }
            }
            return r;
        }
        /// <summary>
        /// Only file entries are considered, so a folder name is reported as not found. The first
        /// case-insensitive match is removed in its own update, and a missing name raises an
        /// exception rather than being ignored.
        /// </summary>
        public static void DeleteEntry(ZipFile poZip, string psFQFilename)
        {
            ZipEntry oFileEntry = null;
            string sFilename = psFQFilename.ToUpper();
            foreach (ZipEntry e in poZip)
            {
                if (!e.IsDirectory)
                {
                    if (e.Name.ToUpper().Equals(sFilename))
                    {
                        oFileEntry = e;
                        break;
                    }
                }
            }
            if (oFileEntry != null)
            {
                poZip.BeginUpdate();
                poZip.Delete(oFileEntry);
                poZip.CommitUpdate();
            }
            else
            {
                throw new Exception("Entry '" + psFQFilename + "' not found");
            }
        }
        /// <summary>
        /// FindEntry with ignoreCase true returns the entry's index or -1, so this is true for file
        /// and folder entries alike.
        /// </summary>
        public static bool EntryExists(ZipFile poZip, string psFQFilename)
        {
            bool r = false;
            r = false;
            r = (poZip.FindEntry(psFQFilename, true ) >= 0);
            return r;
        }
        public static bool AddEntryBytes(ZipFile poZip, string psFQFilename, DateTime pdTimestamp, byte[] pbContent)
        {
            bool r = false;
            r = false;
            string sFilename = psFQFilename;
            // An existing entry of the same name is removed first so the archive does not end up
            // holding two entries with that name. DeleteEntry runs its own
            // BeginUpdate/CommitUpdate, so this entry's update is begun after it.
            if (Zip.EntryExists(poZip, psFQFilename) == true) Zip.DeleteEntry(poZip, psFQFilename);
            poZip.BeginUpdate();
            ZipEntry e = new ZipEntry(psFQFilename);
            MemoryStream stream = new MemoryStream();
            stream.Write(pbContent, 0, pbContent.Length);
            CustomStaticDataSource dataSource = new CustomStaticDataSource();
            dataSource.SetStream(stream);
            // Add only queues the entry; its content is read from the data source when
            // CommitUpdate writes the archive.
            poZip.Add(dataSource, e);
            poZip.CommitUpdate();
            // Returns true whenever no exception was raised; there is no false path.
            r = true;
            return r;
        }
        public static string ExtractEntryString(ZipFile poZip, string psFQFilename)
        {
            // Bytes are decoded as UTF-8, and a missing entry surfaces as the exception from
            // ExtractEntryBytes.
            return System.Text.Encoding.UTF8.GetString(ExtractEntryBytes(poZip, psFQFilename));
        }
        /// <summary>
        /// EntryExists also accepts folder names, but the scan below skips folders, so a name that
        /// matches only a folder returns null instead of throwing. The caller owns the returned
        /// reader and the entry stream it wraps.
        /// </summary>
        public static StreamReader ExtractEntryStream(ZipFile poZip, string psFQFilename)
        {
            StreamReader r = null;
            r = null;
            if (Zip.EntryExists(poZip, psFQFilename) == true)
            {
                string sFilename = psFQFilename.ToUpper();
                ZipEntry oFileEntry = null;
                foreach (ZipEntry e in poZip)
                {
                    if (!e.IsDirectory)
                    {
                        if (e.Name.ToUpper().Equals(sFilename))
                        {
                            oFileEntry = e;
                            break;
                        }
                    }
                }
                if (oFileEntry != null)
                {
                    r = new StreamReader(poZip.GetInputStream(oFileEntry));
                }
            }
            else
            {
                throw new Exception("file '" + psFQFilename + "' not found");
            }
            return r;
        }
        public static byte[] ExtractEntryBytes(ZipFile poZip, string psFQFilename)
        {
            byte[] r = null;
            MemoryStream m = null;
            r = null;
            if (Zip.EntryExists(poZip, psFQFilename) == true)
            {
                m = new MemoryStream();
                ZipEntry oFileEntry = null;
                string sFilename = psFQFilename.ToUpper();
                // Unlike the other lookups, this scan does not skip folder entries, so the first
                // case-insensitive name match of either kind is read.
                foreach (ZipEntry e in poZip)
                {
                    if ((e.Name.ToUpper() ?? "") == (sFilename ?? ""))
                    {
                        oFileEntry = e;
                        break;
                    }
                }
                if (oFileEntry != null)
                {
                    using (Stream stream = poZip.GetInputStream(oFileEntry))
                    {
                        byte[] buffer = new byte[4096];
                        using (var ms = new MemoryStream())
                        {
                            // Copies the entry's decompressed content through a 4096-byte buffer
                            // into memory; ToArray then gives an array sized to the data read.
                            StreamUtils.Copy(stream, ms, buffer);
                            r = ms.ToArray();

                        }
                    }
                }
            }
            else
            {
                throw new Exception("file '" + psFQFilename + "' not found");
            }
            return r;
        }
        /// <summary>
        /// Reads in 4097-byte chunks until Read returns 0 and returns everything read as one array.
        /// </summary>
        private static byte[] ReadAllBytes(BinaryReader reader)
        {
            using (var ms = new MemoryStream())
            {
                byte[] buffer = new byte[4097];
                int read;

                do
                {
                    read = reader.Read(buffer, 0, buffer.Length);
                    if (read > 0)
                        ms.Write(buffer, 0, read);
                }
                while (read != 0);

                return ms.ToArray();
            }
        }
        /// <summary>
        /// Returns false for a null or blank name, or when the file exists and overwrite is false;
        /// otherwise it creates the file, replacing an existing one.
        /// </summary>
        public static bool Create(string psFQContainerFilename, bool pbOverwrite, string psPassword = "")
        {
            bool r = false;
            r = false;
            bool bCreate = true;
            if (string.IsNullOrWhiteSpace(psFQContainerFilename) == false)
            {
                if (File.Exists(psFQContainerFilename) == true)
                {
                    if (pbOverwrite == true)
                    {
                        bCreate = true;
                    }
                    else
                    {
                        bCreate = false;
                    }
                }
                if (bCreate == true)
                {
                    using (ZipFile zippy = ZipFile.Create(psFQContainerFilename))
                    {
                        if (psPassword != "") zippy.Password = psPassword;
                        // The new archive is given a single folder entry, stored as "init/",
                        // before it is closed.
                        Zip.CreateFolderEntry(zippy, "init");
                        zippy.Close();
                        r = true;
                    }
                }
            }
            return r;
        }
        /// <summary>
        /// Supplies an already-filled stream to ZipFile.Add; GetSource hands back the same stream
        /// object on every call.
        /// </summary>
        private class CustomStaticDataSource : IStaticDataSource
        {
            private Stream _stream;

            // Implement method from IStaticDataSource
            public Stream GetSource()
            {
                return _stream;
            }

            // Call this to provide the memorystream
            public void SetStream(Stream inputStream)
            {
                _stream = inputStream;
                // Rewinding matters because AddEntryBytes writes the content first, leaving the
                // position at the end; without it the entry would be read from the end and come
                // out empty.
                _stream.Position = 0;
            }
        }
    }
}
