/*
 * Wraps the SharpZipLib ZipFile class with static helpers that open or create an archive, check
 * for and create folder entries, list the entries under a prefix, and add, delete or extract
 * single entries. Entries are found by linear scans that compare upper-cased names. EntryExists is
 * the exception and uses FindEntry with ignoreCase set. Each modifying helper first commits any
 * update already in progress, then runs its own BeginUpdate/CommitUpdate pair, so its change is
 * written before it returns. The extract and delete helpers throw when the named entry is absent.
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
        /// Opens an existing archive by path and assigns the password only when one other than the
        /// default is passed.
        /// </summary>
        public static ZipFile Open(string psZipFilename, string psPassword = "")
        {
            ZipFile v;

            v = new ZipFile(psZipFilename);
            if (psPassword != "")
            {
                v.Password = psPassword;
            }

            return v;
        }

        #region Entry related features.

        /// <summary>
        /// Matches only directory entries. Trailing slashes are trimmed from both names before an
        /// upper-cased compare, so "Docs", "docs/" and an entry named "DOCS/" all match. The scan
        /// stops at the first hit.
        /// </summary>
        public static bool FolderExists(ZipFile poZip, string psFolderPath)
        {
            bool v;

            v = false;

            foreach (ZipEntry currEntry in poZip)
            {
                if (currEntry.IsDirectory == true && currEntry.Name.TrimEnd('/').ToUpper().Equals(psFolderPath.TrimEnd('/').ToUpper()))
                {
                    v = true;
                    break;
                }
            }

            return v;
        }

        /// <summary>
        /// Does nothing if the folder already exists. Otherwise it commits any pending update and
        /// writes the directory in its own committed batch. A slash is appended, so "init" is
        /// stored as "init/".
        /// </summary>
        public static void CreateFolderEntry(ZipFile poZip, string psFolderPath)
        {
            if (FolderExists(poZip, psFolderPath) == false)
            {
                if (poZip.IsUpdating == true)
                {
                    poZip.CommitUpdate();
                }

                poZip.BeginUpdate();
                poZip.AddDirectory(psFolderPath + "/");
                poZip.CommitUpdate();
            }
        }

        /// <summary>
        /// This is a case-insensitive prefix match that excludes the entry equal to the path
        /// itself. For example, "docs/" returns "docs/a.txt" and "docs/sub/b.txt" but not "docs/".
        /// Without a trailing slash, "docs" would also match "docs2/x".
        /// </summary>
        public static List<ZipEntry> GetFolderEntries(ZipFile poZip, string psFolderPath)
        {
            List<ZipEntry> v;

            v = new List<ZipEntry>();

            foreach (ZipEntry currEntry in poZip)
            {
                if (currEntry.Name.ToUpper().StartsWith(psFolderPath.ToUpper()) && !currEntry.Name.ToUpper().Equals(psFolderPath.ToUpper()))
                {
                    v.Add(currEntry);
                }
            }

            return v;
        }

        /// <summary>
        /// Targets the first non-directory entry whose name matches ignoring case and throws if
        /// there is none. The catch block rethrows the exception unchanged.
        /// </summary>
        public static void DeleteEntry(ZipFile poZip, string psFQFilename)
        {
            try
            {
                ZipEntry foundEntry;
                string entryName;

                foundEntry = null;
                entryName = psFQFilename.ToUpper();
                foreach (ZipEntry theEntry in poZip)
                {
                    if (theEntry.IsDirectory == false && theEntry.Name.ToUpper().Equals(entryName))
                    {
                        foundEntry = theEntry;
                        break;
                    }
                }

                // Any update already in progress is committed first, so the deletion is applied in
                // its own BeginUpdate/CommitUpdate pair.
                if (foundEntry != null)
                {
                    if (poZip.IsUpdating == true)
                    {
                        poZip.CommitUpdate();
                    }

                    poZip.BeginUpdate();
                    poZip.Delete(foundEntry);
                    poZip.CommitUpdate();
                }
                else
                {
                    throw new Exception("Entry '" + psFQFilename + "' not found");
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// FindEntry returns the entry index, or -1 when nothing matches, with case ignored.
        /// </summary>
        public static bool EntryExists(ZipFile poZip, string psFQFilename)
        {
            return (poZip.FindEntry(psFQFilename, true) >= 0);
        }

        /// <summary>
        /// Replaces an existing entry of the same name by deleting it first, which commits
        /// separately, and then adds the new content in a second commit. It returns true whenever
        /// no exception is thrown.
        /// </summary>
        public static bool AddEntryBytes(ZipFile poZip, string psFQFilename, DateTime pdTimestamp, byte[] pbContent)
        {
            if (EntryExists(poZip, psFQFilename) == true)
            {
                DeleteEntry(poZip, psFQFilename);
            }

            if (poZip.IsUpdating == true)
            {
                poZip.CommitUpdate();
            }

            poZip.BeginUpdate();

            var entry = new ZipEntry(psFQFilename);
            // The bytes are copied into a MemoryStream, which is left positioned at its end.
            // SetStream rewinds it so the archive reads the content from the first byte.
            MemoryStream A_stream = new MemoryStream();
            A_stream.Write(pbContent, 0, pbContent.Length);
            CustomStaticDataSource staticFileDataSource = new CustomStaticDataSource();
            staticFileDataSource.SetStream(A_stream);
            poZip.Add(staticFileDataSource, entry);
            poZip.CommitUpdate();
            return true;
        }

        /// <summary>
        /// Decodes the entry's bytes as UTF-8.
        /// </summary>
        public static string ExtractEntryString(ZipFile poZip, string psFQFilename)
        {
            return System.Text.Encoding.UTF8.GetString(ExtractEntryBytes(poZip, psFQFilename));
        }

        /// <summary>
        /// Returns an open input stream that the caller must dispose. Directories are skipped in
        /// the scan, so a name that matches only a directory yields null rather than an exception.
        /// </summary>
        public static System.IO.Stream ExtractEntryStream(ZipFile poZip, string psFQFilename)
        {
            Stream outStream;

            outStream = null;

            // Existence is checked with FindEntry first. An absent name throws before the scan
            // runs.
            if (EntryExists(poZip, psFQFilename) == true)
            {
                string SearchName = psFQFilename.ToUpper();

                ZipEntry currEntry = null;
                foreach (ZipEntry theEntry in poZip)
                {
                    if (theEntry.IsDirectory == false && theEntry.Name.ToUpper().Equals(SearchName))
                    {
                        currEntry = theEntry;
                        break;
                    }
                }

                if (currEntry != null)
                {
                    outStream = poZip.GetInputStream(currEntry);
                }
            }
            else
            {
                throw new Exception("file '" + psFQFilename + "' not found");
            }

            return outStream;
        }

        /// <summary>
        /// Unlike the stream variant, this scan does not skip directory entries. The entry is
        /// copied through a 4096-byte buffer into memory, and the entry stream is disposed before
        /// the array is returned.
        /// </summary>
        public static byte[] ExtractEntryBytes(ZipFile poZip, string psFQFilename)
        {
            byte[] outBytes;
            outBytes = null;
            if (EntryExists(poZip, psFQFilename) == true)
            {
                ZipEntry currEntry = null;

                string SearchName = psFQFilename.ToUpper();
                foreach (ZipEntry theEntry in poZip)
                {
                    if (theEntry.Name.ToUpper() == SearchName)
                    {
                        currEntry = theEntry;
                        break;
                    }
                }

                if (currEntry != null)
                {
                    using (Stream zipStream = poZip.GetInputStream(currEntry))
                    {
                        Byte[] buffer = new Byte[4096];
                        using (MemoryStream memStream = new MemoryStream())
                        {
                            StreamUtils.Copy(zipStream, memStream, buffer);
                            outBytes = memStream.ToArray();
                        }
                    }
                }
            }
            else
            {
                throw new Exception("file '" + psFQFilename + "' not found");
            }

            return outBytes;
        }

        /// <summary>
        /// Reads in chunks until Read returns 0 and appends each chunk to a MemoryStream. Empty
        /// input gives an empty array.
        /// </summary>
        private static byte[] ReadAllBytes(BinaryReader reader)
        {
            using (MemoryStream ms = new MemoryStream())
            {
                byte[] buffer = new byte[4097];
                int count;
                do
                {
                    count = reader.Read(buffer, 0, buffer.Length);
                    if (count > 0)
                    {
                        ms.Write(buffer, 0, count);
                    }
                }
                while (count != 0);
                return ms.ToArray();
            }
        }

        #endregion Entry related features.

        #region Container file and folder related features.

        /// <summary>
        /// Returns false for a null or whitespace path, or when the file exists and overwriting is
        /// not allowed. Otherwise it creates the archive, applies a non-empty password, adds the
        /// directory entry "init/" through CreateFolderEntry, closes the archive and returns true.
        /// </summary>
        public static bool Create(string psFQContainerFilename, bool pbOverwrite, string psPassword = "")
        {
            bool v;

            v = false;

            bool bDoCreate = true;

            if (string.IsNullOrWhiteSpace(psFQContainerFilename) == false)
            {
                if (System.IO.File.Exists(psFQContainerFilename) == true)
                {
                    // file exists
                    if (pbOverwrite == true)
                    {
                        bDoCreate = true;
                    }
                    else
                    {
                        // not allowed to overwrite existing file.
                        bDoCreate = false;
                    }
                }

                if (bDoCreate == true)
                {
                    using (var zipToOpen = ZipFile.Create(psFQContainerFilename))
                    {
                        if (psPassword != "")
                        {
                            zipToOpen.Password = psPassword;
                        }

                        // CreateFolderEntry commits its own update, so the directory is written
                        // before Close.
                        Zip.CreateFolderEntry(zipToOpen, "init");

                        zipToOpen.Close();
                        v = true;
                    }
                }
            }

            return v;
        }

        /// <summary>
        /// Supplies entry content to ZipFile.Add as an IStaticDataSource. GetSource hands back
        /// whichever stream was last passed to SetStream, so SetStream must be called before the
        /// source is added.
        /// </summary>
        class CustomStaticDataSource : IStaticDataSource
        {
            private Stream _stream;

            public Stream GetSource()
            {
                return _stream;
            }

            // Call this to provide the static data
            public void SetStream(Stream inputStream)
            {
                _stream = inputStream;
                // The archive reads from the stream's current position, so the position is reset
                // to the start.
                _stream.Position = 0;
            }
        }
        #endregion Container file and folder related features.
    }
}
