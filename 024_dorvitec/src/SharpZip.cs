using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using ICSharpCode.SharpZipLib.Zip;

namespace dorvitec
{
    /// <summary>
    /// Encrypt and zip files and memory streams using SharpZipLib
    /// </summary>
    public sealed class SharpZip
    {
        private class CustomStaticDataSource : IStaticDataSource
        {
            private Stream _stream;

            /// <summary>
            /// Gets a source for the ICSharpCode.SharpZipLib.Zip.IStaticDataSource interface
            /// </summary>
            /// <returns></returns>
            public Stream GetSource()
            {
                return _stream;
            }

            /// <summary>
            /// Sets the stream as data source for the ICSharpCode.SharpZipLib.Zip.IStaticDataSource interface
            /// </summary>
            /// <param name="inputStream"></param>
            public void SetStream(Stream inputStream)
            {
                _stream = inputStream;
                // The stream is rewound because it has just been written to; the zip library reads
                // it from the current position.
                _stream.Position = 0;
            }
        }

        /* CreateOutputStream
        */

        /// <summary>
        /// Creates a ZipOutputStream for (encrypted) zipping files from the file system, from an existing FileStream or MemoryStream.
        /// Also used as inner function for GetZippedMemoryStream.
        /// </summary>
        /// <param name="poStream">Must be opened as either create, read/write, write, ... Doesn't matter whether networked or local.</param>
        /// <param name="psPassword">Encryption password for the zip entries in the stream. Name and path of the zip file is not encoded. Rather leave empty or salt only.</param>
        /// <param name="pbIsStreamOwner">Set to False in order to keep the originally passed Stream alive after running the ZipOutputStream (used in GetZippedMemoryStream only)</param>
        /// <param name="peUseZip64"></param>
        /// <returns></returns>
        public static ZipOutputStream CreateOutputStream(Stream poStream, string psPassword, bool pbIsStreamOwner = true, UseZip64 peUseZip64 = UseZip64.On)
        {
            ZipOutputStream loZOStream = new ZipOutputStream(poStream);
            // Level 9 is the strongest Deflate compression, which trades speed for size.
            loZOStream.SetLevel(9);
            loZOStream.Password = psPassword;

            // With IsStreamOwner set to true, closing the zip stream also closes poStream.
            loZOStream.IsStreamOwner = pbIsStreamOwner;
            loZOStream.UseZip64 = peUseZip64;

            return loZOStream;
        }

        /* GetZippedMemoryStream
        */

        /// <summary>
        /// Zips the files of a filesystem folder (recursively) into the given ZipOutputStream. The passed stream is kept alive.
        /// </summary>
        /// <param name="psBaseDir">Path of the folder which is to be zipped</param>
        /// <param name="poStream">Must be opened as either create, read/write or write</param>
        /// <param name="poZOStream">Stream to zip filesystem- or other input into</param>
        /// <param name="psSearchPattern">Search pattern for files in filesystem folder. Is recursive!</param>
        /// <param name="peUseZip64"></param>
        public static void GetZippedMemoryStream(String psBaseDir, Stream poStream, ZipOutputStream poZOStream, String psSearchPattern = "*.*", UseZip64 peUseZip64 = UseZip64.On)
        {
            _AddFiles2OutputStream(psBaseDir, poStream, psSearchPattern, true, "", "", "", poZOStream, false, peUseZip64, false );
        }

        /* InternalHelpers
        */

        /// <summary>
        /// Inner function for directory zipping. Calls AddDirectory2OutputStream to add the files of the folder.
        /// </summary>
        /// <param name="psBaseDir">Path of the folder which is to be zipped</param>
        /// <param name="poInputStream">Must be opened as either create, read/write or write</param>
        /// <param name="psSearchPattern">Search pattern for files in filesystem folder. Is recursive!</param>
        /// <param name="pbIncludeSubDirs">Please specify whether the file search recurses through subfolders in the base path </param>
        /// <param name="psOutputPassword">Encryption password for the zip entries in the stream. Name and path of the zip file is not encoded. Rather leave empty or salt only.</param>
        /// <param name="psZipFilename">Name of an existing zip file on disk which is opened for reading if it exists.</param>
        /// <param name="psZipFilePassword">Password of the existing zip file on disk.</param>
        /// <param name="peUseZip64"></param>
        /// <param name="poZOStream">ZipOutputStream. Send null for this argument in order to create one on poInputStream.</param>
        /// <param name="pbIsStreamOwner">Set to False in order to keep the originally passed Stream alive after running the ZipOutputStream</param>
        /// <param name="pbIncludeBaseDir">Include basedir in generated paths</param>
        private static void _AddFiles2OutputStream(String psBaseDir, Stream poInputStream, String psSearchPattern = "*.*", Boolean pbIncludeSubDirs = true, string psOutputPassword = "", string psZipFilename = "", String psZipFilePassword = "", ZipOutputStream poZOStream = null, Boolean pbIsStreamOwner = true, UseZip64 peUseZip64 = UseZip64.On, bool pbIncludeBaseDir=false)
        {
            if (!System.IO.Directory.Exists(psBaseDir))
                throw new System.Exception("_AddFiles2OutputStream.BaseDir: '" + psBaseDir + "' not found");

            // When the zip file exists it is opened here and given its password, but it is only
            // passed on to AddDirectory2OutputStream and never read there.
            ZipInputStream loZIStream=null;// Input-stream for zip-file on disk. Is used if zip file exists.
            if (System.IO.File.Exists(psZipFilename))
            {
                loZIStream = new ZipInputStream( new FileStream(psZipFilename, FileMode.Open) );
                loZIStream.Password = psZipFilePassword;
            }

            if (poZOStream == null)
                poZOStream = CreateOutputStream(poInputStream, psOutputPassword, pbIsStreamOwner, peUseZip64);

            // The using block disposes the output stream even when it was passed in by the caller,
            // so a ZipOutputStream handed to this method cannot be written to afterwards.
            using (poZOStream)
            {
                AddDirectory2OutputStream(psBaseDir, poZOStream, loZIStream, psSearchPattern,
                    pbIncludeSubDirs, pbIncludeBaseDir);

                // Only a FileStream target is finished and closed here. For any other stream, such
                // as a MemoryStream, the central directory is still written when the using block
                // disposes the ZipOutputStream, and the underlying stream stays open when
                // IsStreamOwner is false.
                if (poInputStream.GetType()==typeof(FileStream))
                {
                    poZOStream.Finish();
                    poZOStream.Close();
                }
            }

        }

        /// <summary>
        /// Used to add the files of filesystem folders to zips
        /// </summary>
        /// <param name="psBaseDir"></param>
        /// <param name="poZOStream"></param>
        /// <param name="poZIStream">Input-stream for zip-file on disk. Is used if zip file exists.</param>
        /// <param name="psSearchPattern"></param>
        /// <param name="pbIncludeSubDirs"></param>
        /// <param name="pbIncludeBaseDir"></param>
        private static void AddDirectory2OutputStream(String psBaseDir, ZipOutputStream poZOStream, ZipInputStream poZIStream,
                                                        String psSearchPattern, Boolean pbIncludeSubDirs = true, bool pbIncludeBaseDir = false)
        {
            string[] lsFQFilesToZip = GetFQFilesToZip(psBaseDir, psSearchPattern, pbIncludeSubDirs);

            foreach (string lsFQILogFileToZip in lsFQFilesToZip)
            {
                AddFile2OutputStream(psBaseDir, lsFQILogFileToZip, poZOStream);
            }
        }

        /// <summary>
        /// Add a file from disk to the zip output stream, using its path relative to the base folder as entry name
        /// </summary>
        /// <param name="psBaseDir"></param>
        /// <param name="psFQFile2Zip"></param>
        /// <param name="poZOStream"></param>
        private static void AddFile2OutputStream(String psBaseDir, String psFQFile2Zip, ZipOutputStream poZOStream)
        {
            using (FileStream fileStreamIn = File.OpenRead(psFQFile2Zip))
            {
                // The entry name is the file path relative to the base folder. A leading "." before
                // a "\" and then a leading "\" are stripped, and CleanName turns separators into "/", e.g.
                // "C:\base\sub\f.txt" with base "C:\base" becomes "sub/f.txt".
                ZipEntry fileEntry = new ZipEntry(ZipEntry.CleanName(FixFileNamePraefix(GetPathInZip(psBaseDir, psFQFile2Zip))))
                {
                    DateTime = DateTime.Now,
                    Size = fileStreamIn.Length
                };

                AddDataToZip(poZOStream, fileEntry, fileStreamIn);
                fileStreamIn.Close();
            }
        }

        /// <summary>
        /// Add filesystem files to zipoutputstream
        /// </summary>
        /// <param name="poZOStream"></param>
        /// <param name="poZipEntry"></param>
        /// <param name="poZipData"></param>
        private static void AddDataToZip(ZipOutputStream poZOStream, ZipEntry poZipEntry, Stream poZipData)
        {
            // PutNextEntry closes any previous entry, so every call starts a new entry and the
            // data written afterwards belongs to that entry.
            poZOStream.PutNextEntry(poZipEntry);

            byte[] buffer = new byte[65535];
            int len;
            while ((len = poZipData.Read(buffer, 0, buffer.Length)) > 0)
            {
                poZOStream.Write(buffer, 0, len);
            }
        }

        /* Unzip
        */

        /// <summary>
        /// Unzips a file from disk to a given target folder content goes into the folder, not the folder itself. 
        /// </summary>
        /// <param name="psFQZipFileName">Zip file from disk</param>
        /// <param name="psTargetFolder">Target folder. Zip contents go into the target folder.</param>
        /// <param name="pbFlattenFolders">All zips entry folders are flattened. File names of the entries are normalized.</param>
        /// <returns>Returns True/</returns>
        public static bool Unzip(string psFQZipFileName, string psTargetFolder, bool pbFlattenFolders=false)
        {
            bool lbRetVal=false;

            using (var s = new ZipInputStream(File.OpenRead(psFQZipFileName)))
            {
                ZipEntry theEntry;
                while ((theEntry = s.GetNextEntry()) != null)
                {
                    // Zip entry names use forward slashes; they are turned into the system's
                    // separators before any path handling, so "a/b.txt" becomes "a\b.txt" on Windows.
                    string lcEntryFileName = theEntry.Name.Replace('/', Path.DirectorySeparatorChar);
                    string lcFQTargetFile = null;

                    // Directory entries only create folders and carry no data. When flattening,
                    // they are skipped entirely because every file lands directly in the target
                    // folder.
                    if (theEntry.IsDirectory)
                    {
                        if (!pbFlattenFolders)
                            Directory.CreateDirectory(GetTargetPath(psTargetFolder, lcEntryFileName));
                        continue;
                    }

                    // create directory
                    if (pbFlattenFolders)
                        lcFQTargetFile = GetTargetPath(psTargetFolder, Path.GetFileName( lcEntryFileName ));
                    else
                    {
                        lcFQTargetFile = GetTargetPath(psTargetFolder, lcEntryFileName);
                        // The parent folder is created even when no directory entry for it exists
                        // in the archive, since archives need not list their folders.
                        Directory.CreateDirectory(Path.GetDirectoryName(lcFQTargetFile));
                    }


                    using (FileStream streamWriter = File.Create(lcFQTargetFile))
                    {
                        byte[] data = new byte[4096];

                        // Copy reads only the current entry's data from the ZipInputStream, up to
                        // the entry's end, so the loop can go on with GetNextEntry.
                        ICSharpCode.SharpZipLib.Core.StreamUtils.Copy(s, streamWriter, data);
                    }
                }

                // Stays false only when an exception escapes; reaching this point means every
                // entry was written.
                lbRetVal = true;
            }

            return lbRetVal;
        }

        /// <summary>
        /// Unzips file with the given entry code from zipfile on disk into output folder
        /// </summary>
        /// <param name="psFQZipFileName"></param>
        /// <param name="psFQZipEntryName"></param>
        /// <param name="psTargetFolder"></param>
        /// <param name="pbFlattenFolder"></param>
        /// <param name="psExtractedFileName"></param>
        /// <returns></returns>
        public static bool UnzipFileEntry(string psFQZipFileName, string psFQZipEntryName, string psTargetFolder, bool pbFlattenFolder = false, string psExtractedFileName="")
        {
            bool lbRetVal = false;

            // Focus on specific file, find entry, check whether it matches the given path in the zip.
            ZipFile lzZip = SharpZip.LoadFile( psFQZipFileName );
            if (lzZip != null)
            {
                // GetEntry only confirms that the entry exists and is not a folder; the data is
                // then read by streaming through the archive again until the matching name comes
                // up.
                ZipEntry lzEntry = SharpZip.GetEntry( lzZip, psFQZipEntryName );
                lzZip.Close();

                if (lzEntry != null)
                {
                    using (var s = new ZipInputStream(File.OpenRead(psFQZipFileName)))
                    {
                        ZipEntry theEntry;
                        while ((theEntry = s.GetNextEntry()) != null)
                        {
                            // The name is compared without regard to case and must match the whole
                            // entry name including its folder path, in the same way GetEntry
                            // matched it above.
                            if ( theEntry.Name.ToUpper() == psFQZipEntryName.ToUpper() ) {

                                // A replacement file name keeps the entry's folder, e.g. entry
                                // "a/b.txt" with "c.txt" becomes "a\c.txt". Without one, the
                                // entry's own path is used.
                                if (string.IsNullOrWhiteSpace(psExtractedFileName))
                                    psExtractedFileName = theEntry.Name.Replace('/', Path.DirectorySeparatorChar);
                                else
                                    psExtractedFileName = Path.Combine( Path.GetDirectoryName( theEntry.Name.Replace('/', Path.DirectorySeparatorChar) ), psExtractedFileName );

                                string lcFQTargetFile = null;

                                // create directory
                                if (pbFlattenFolder)
                                    lcFQTargetFile = GetTargetPath(psTargetFolder, Path.GetFileName(psExtractedFileName));
                                else
                                {
                                    lcFQTargetFile = GetTargetPath(psTargetFolder, psExtractedFileName);
                                    Directory.CreateDirectory(Path.GetDirectoryName(lcFQTargetFile));
                                }

                                using (FileStream streamWriter = File.Create(lcFQTargetFile))
                                {
                                    byte[] data = new byte[4096];
                                    ICSharpCode.SharpZipLib.Core.StreamUtils.Copy(s, streamWriter, data);
                                }

                                lbRetVal = true;

                                break;
                            }
                        }
                    }
                }
            }
            return lbRetVal;
        }

        /* InternalHelpersBasedOnGivenFunctions
        */

        /// <summary>
        /// Resolves an entry path below the target folder; entries resolving outside of it are rejected
        /// </summary>
        /// <param name="psTargetFolder"></param>
        /// <param name="psRelativePath"></param>
        /// <returns></returns>
        private static string GetTargetPath(string psTargetFolder, string psRelativePath)
        {
            char[] laSeparators = { Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar };
            // An empty or null target folder means the current working directory. Trailing
            // separators are trimmed so the base is compared in one canonical form, e.g. "C:\out\"
            // becomes "C:\out".
            string lcBase = Path.GetFullPath(string.IsNullOrEmpty(psTargetFolder) ? "." : psTargetFolder).TrimEnd(laSeparators);
            // Combining with the base plus a trailing separator and then calling GetFullPath
            // collapses ".." segments, so an entry such as "..\x" resolves above the base and
            // fails the prefix check below; an absolute entry path replaces the base entirely in
            // Path.Combine and is rejected the same way.
            string lcTarget = Path.GetFullPath(Path.Combine(lcBase + Path.DirectorySeparatorChar, psRelativePath));

            // The prefix includes a trailing separator so that a sibling such as "C:\out2" does
            // not pass as inside "C:\out"; the second test lets an entry that resolves to the base
            // folder itself through. The comparison ignores case, as Windows paths do.
            if (!lcTarget.StartsWith(lcBase + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) &&
                !string.Equals(lcTarget.TrimEnd(laSeparators), lcBase, StringComparison.OrdinalIgnoreCase))
                throw new IOException("Entry '" + psRelativePath + "' resolves outside of the target folder");

            return lcTarget;
        }

        /// <summary>
        /// See GetFQFilesToZip
        /// </summary>
        /// <param name="psBaseDir"></param>
        /// <param name="psSearchPattern"></param>
        /// <param name="pbIncludeSubDirs"></param>
        /// <returns></returns>
        private static string[] GetFQFilesToZip(String psBaseDir, String psSearchPattern, Boolean pbIncludeSubDirs)
        {
            return Directory.GetFiles(psBaseDir, psSearchPattern, (pbIncludeSubDirs ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly));
        }

        /// <summary>
        /// See GetPathInZip for file system folders
        /// </summary>
        /// <param name="baseFolder"></param>
        /// <param name="path"></param>
        /// <returns></returns>
        private static string GetPathInZip(string baseFolder, string path)
        {
            if (path == null) return null;
            if (baseFolder == null) return path;
            // The prefix match is case-sensitive; a path that does not start with the base folder
            // is returned whole.
            return path.StartsWith(baseFolder) ? path.Remove(0, baseFolder.Length) : path;
        }

        /// <summary>
        /// See FixFileNamePraefix for file system folders
        /// </summary>
        /// <param name="psFfileName"></param>
        /// <returns></returns>
        private static string FixFileNamePraefix(string psFfileName)
        {
            // A leading "." is removed only when a "\" follows it, then one leading "\" is
            // removed, so ".\x" becomes "x".
            if (psFfileName.StartsWith(@".\"))
                psFfileName = psFfileName.Remove(0, 1);
            if (psFfileName.StartsWith(@"\"))
                psFfileName = psFfileName.Remove(0, 1);

            return psFfileName;
        }


        /* ZipQueryingFunctions 
            * ZipErrorHandling
            */
        /// <summary>
        /// Find an entry, allow postfix match, return path.
        /// </summary>
        /// <param name="psFQZipFile"></param>
        /// <param name="psEntryName"></param>
        /// <returns></returns>
        public static string FindEntryAndReturnPath(string psFQZipFile, string psEntryName)
        {
            string lcPath = null;
            ZipEntry theEntry = null;

            using (var s = new ZipInputStream(File.OpenRead(psFQZipFile)))
            {
                int lnSearchLen = psEntryName.Length;

                while ((theEntry = s.GetNextEntry()) != null)
                {

                    string lcEntryPath = theEntry.Name;

                    // Matches entries whose name ends with the search text, ignoring case, e.g.
                    // "b.txt" finds "dir/sub/b.txt". The first match in archive order wins, and
                    // null is returned when nothing matches. Directory entries are not excluded.
                    if (lnSearchLen <= lcEntryPath.Length)
                        if (lcEntryPath.Substring(lcEntryPath.Length - lnSearchLen).ToUpper() == psEntryName.ToUpper())
                        {
                            lcPath = lcEntryPath;
                            break;
                        }//match
                }//while more entries are present
            }//using

            return lcPath;
        }

        /// <summary>
        /// File based Zip46 file to zip erzeugen. Zip in ein MemoryStream zu überführen ist nicht so schnell, besonders wenn ein grosses File erzeugt werden soll. 
        /// </summary>
        /// <param name="psFQZipFilename">Raw-Filename of ZipFile to create</param>
        /// <param name="pbOverwrite">Overwrite without concern of contents</param>
        /// <param name="psPassword">Encryption password for the zip entries. Name and path of the zip file is not encoded. Rather leave empty or salt only.</param>
        /// <param name="peUseZip64"></param>
        /// <returns></returns>
        public static bool CreateFile(string psFQZipFilename, bool pbOverwrite, string psPassword = "", UseZip64 peUseZip64 = UseZip64.On)
        {
            bool lbSuccess = false;

            bool lbProceed = true;

            if (!String.IsNullOrWhiteSpace(psFQZipFilename))
            {
                if (File.Exists(psFQZipFilename))
                {
                    if (pbOverwrite)
                    {
                        lbProceed = true;
                    }
                    else
                    {
                        // An existing file without the overwrite flag makes the method return
                        // false and leaves the file as it is. A null or blank name also returns
                        // false.
                        lbProceed = false;
                    }
                }

                if (lbProceed)
                {
                    using (ZipFile loNewZipFile = ZipFile.Create(psFQZipFilename))
                    {
                        // Ensure that saving the file will write the output zip to the underlying stream being passed into the ZipFile.Create method, and not just close the stream.
                        loNewZipFile.IsStreamOwner = true;
                        loNewZipFile.Password = psPassword;
                        loNewZipFile.UseZip64 = peUseZip64;

                        // A placeholder folder entry "init" is written because a zip that has just
                        // been created has nothing committed yet; the file is only written once an
                        // update is committed.
                        CreateFolderEntry(loNewZipFile, "init");
                        loNewZipFile.Close();

                        lbSuccess = true;
                    }
                }
            }

            return lbSuccess;
        }

        /// <summary>
        /// Load a zip file from disk with error handling...
        /// </summary>
        /// <param name="psFQZipFilename"></param>
        /// <param name="psPassword">Encryption password for the zip entries. Name and path of the zip file is not encoded. Rather leave empty or salt only.</param>
        /// <param name="peUseZip64"></param>
        /// <returns></returns>
        public static ZipFile LoadFile(string psFQZipFilename, string psPassword = "", UseZip64 peUseZip64 = UseZip64.On)
        {
            if (!File.Exists(psFQZipFilename))
                throw new Exception("LoadZipFile: '" + psFQZipFilename + "' not found");

            return new ZipFile(psFQZipFilename) { IsStreamOwner = true, Password = psPassword, UseZip64 = peUseZip64 };
        }

        /// <summary>
        /// Create or return zipfile in which these folders are located...
        /// </summary>
        /// <param name="psFQZipFilename">Filename of Zipfile on filesystem not inside it</param>
        /// <param name="psPassword">Password to encrypt the entries therein.<br/>
        /// Please use and salt only or no encryption, because file size, structure, path names and so forth are given away to any readonly recipient of the zip file. It is already available on the filesystem.</param>
        /// <param name="peUseZip64">Sets the preferred handling of entries requiring Zip64 extensions.</param>
        /// <returns></returns>
        public static ZipFile CreateAndLoad(string psFQZipFilename, string psPassword = "", UseZip64 peUseZip64 = UseZip64.On)
        {
            ZipFile loZipFile = null;

            // An existing file is opened as it is; the password only applies to entries and is not
            // checked here. Zip64 settings are not passed on to LoadFile or CreateFile, so their
            // defaults apply.
            if (File.Exists(psFQZipFilename))
                loZipFile = LoadFile(psFQZipFilename, psPassword);
            else
                if (!File.Exists(psFQZipFilename))
            {
                if (CreateFile(psFQZipFilename, false, psPassword))
                    loZipFile = LoadFile(psFQZipFilename, psPassword);
            }

            return loZipFile;
        }

        /// <summary>
        /// See FolderExists
        /// </summary>
        /// <param name="poZip"></param>
        /// <param name="psFolderPath"></param>
        /// <returns></returns>
        public static bool FolderExists(ZipFile poZip, string psFolderPath)
        {
            bool lbRetVal = false;

            lbRetVal = false;
            foreach (ZipEntry loItem in poZip)
            {
                if (loItem.IsDirectory && loItem.Name.TrimEnd('/').ToUpper().Equals(psFolderPath.TrimEnd('/').ToUpper()))
                {
                    lbRetVal = true;
                    break;
                }
            }

            return lbRetVal;
        }

        /// <summary>
        /// See CreateFolderEntry
        /// </summary>
        /// <param name="poZip"></param>
        /// <param name="psFolderPath"></param>
        public static void CreateFolderEntry(ZipFile poZip, string psFolderPath)
        {
            if (!FolderExists(poZip, psFolderPath))
            {
                // ZipFile allows only one pending update at a time, so any open update is
                // committed before starting a new one.
                if (poZip.IsUpdating)
                    poZip.CommitUpdate();
                poZip.BeginUpdate();
                // The trailing "/" marks the entry as a directory in the zip format.
                poZip.AddDirectory(psFolderPath + "/");
                poZip.CommitUpdate();
            }
        }

        /// <summary>
        /// See GetEntry
        /// </summary>
        /// <param name="poZip"></param>
        /// <param name="psFQFilename"></param>
        /// <returns></returns>
        public static ZipEntry GetEntry(ZipFile poZip, string psFQFilename)
        {
            ZipEntry loRetVal = null;
            string lcName = psFQFilename.ToUpper();

            foreach (ZipEntry loItem in poZip)
            {
                if ((!loItem.IsDirectory && (loItem.Name.ToUpper().Equals(lcName))))
                {
                    loRetVal = loItem;
                    break;
                }
            }

            return loRetVal;
        }

        /// <summary>
        /// See GetFolderEntries
        /// </summary>
        /// <param name="poZip"></param>
        /// <param name="psFolderPath"></param>
        /// <returns></returns>
        public static List<ZipEntry> GetFolderEntries(ZipFile poZip, string psFolderPath)
        {
            List<ZipEntry> loRetVal = null;

            loRetVal = new List<ZipEntry>();
            foreach (ZipEntry loItem in poZip)
            {
                // Only the entry name is upper-cased, so psFolderPath must already be upper case
                // for anything to match. The folder's own entry is left out, and every entry at
                // any depth below the folder is returned.
                if (loItem.Name.ToUpper().StartsWith(psFolderPath) &&
                     (!loItem.Name.ToUpper().Equals(psFolderPath)))
                {
                    loRetVal.Add(loItem);
                }
            }

            return loRetVal;
        }

        /// <summary>
        /// See EntryExists
        /// </summary>
        /// <param name="poZip"></param>
        /// <param name="psFQFilename"></param>
        /// <returns></returns>
        public static bool EntryExists(ZipFile poZip, string psFQFilename)
        {
            // The second argument makes the lookup ignore case, which matches the upper-case
            // comparisons used in GetEntry and DeleteEntry.
            return poZip.FindEntry(psFQFilename, true) >= 0;
        }

        /* ZipFileMembershipFunctions
            */

        /// <summary>
        /// Zip the bytes by their entryname under an existing or new zipfile. Overwrites existing entries.
        /// </summary>
        /// <param name="poZipFile"></param>
        /// <param name="psEntryName"></param>
        /// <param name="pbyteContent"></param>
        /// <returns></returns>
        public static bool AddEntryBytes(ZipFile poZipFile, string psEntryName, byte[] pbyteContent)
        {
            bool lbRetVal = false;

            // Deleting first makes the add an overwrite; the delete commits its own update before
            // the new one begins.
            if (EntryExists(poZipFile, psEntryName))
                DeleteEntry(poZipFile, psEntryName);

            if (poZipFile.IsUpdating)
                poZipFile.CommitUpdate();
            poZipFile.BeginUpdate();

            MemoryStream loMemoryStream = new MemoryStream();
            loMemoryStream.Write(pbyteContent, 0, pbyteContent.Length);

            ZipEntry loEntry = new ZipEntry(psEntryName)
            {
                DateTime = DateTime.Now,
                Size = loMemoryStream.Length
            };

            CustomStaticDataSource loDataSource = new CustomStaticDataSource();
            loDataSource.SetStream(loMemoryStream);

            // The data source hands its MemoryStream to the library, which reads it when
            // CommitUpdate runs, so the stream has to stay alive until then.
            poZipFile.Add(loDataSource, loEntry);
            poZipFile.CommitUpdate();

            lbRetVal = true;

            return lbRetVal;
        }

        /// <summary>
        /// Delete an entry from a zip on disk
        /// </summary>
        /// <param name="poZip"></param>
        /// <param name="poEntry"></param>
        public static void DeleteEntry(ZipFile poZip, ZipEntry poEntry)
        {
            try
            {
                if (poZip.IsUpdating)
                    poZip.CommitUpdate();

                poZip.BeginUpdate();
                poZip.Delete(poEntry);
                poZip.CommitUpdate();

            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// See DeleteEntry
        /// </summary>
        /// <param name="poZip"></param>
        /// <param name="psFQFilename"></param>
        public static void DeleteEntry(ZipFile poZip, string psFQFilename)
        {
            try
            {
                ZipEntry loEntry = null;
                string lcName = psFQFilename.ToUpper();

                foreach (ZipEntry loItem in poZip)
                {
                    if ((!loItem.IsDirectory && (loItem.Name.ToUpper().Equals(lcName))))
                    {
                        loEntry = loItem;
                        break;
                    }
                }

                if (loEntry != null)
                {
                    if (poZip.IsUpdating)
                        poZip.CommitUpdate();

                    poZip.BeginUpdate();
                    poZip.Delete(loEntry);
                    poZip.CommitUpdate();
                }
                else
                {
                    // Only file entries are searched; a name that matches nothing, or only a
                    // folder, throws here.
                    throw new Exception("Entry '" + psFQFilename + "' not found");
                }
            }
            catch (Exception)
            {
                throw;
            }

        }

        /// <summary>
        /// See ExtractEntrySTring
        /// </summary>
        /// <param name="poZip"></param>
        /// <param name="psFQFilename"></param>
        /// <returns></returns>
        public static String ExtractEntryString(ZipFile poZip, string psFQFilename)
        {
            // The entry bytes are decoded as UTF-8; a byte order mark at the start is kept in the
            // resulting string as U+FEFF.
            return Encoding.UTF8.GetString(ExtractEntryBytes(poZip, psFQFilename));
        }

        /// <summary>
        /// See ExtractEntryStream
        /// </summary>
        /// <param name="poZip"></param>
        /// <param name="psFQFilename"></param>
        /// <returns></returns>
        public static StreamReader ExtractEntryStream(ZipFile poZip, string psFQFilename)
        {
            StreamReader loRetVal = null;

            loRetVal = null;

            if (EntryExists(poZip, psFQFilename))
            {
                ZipEntry loEntry = GetEntry(poZip, psFQFilename);
                if (loEntry != null)
                {
                    // The StreamReader reads from the zip's entry stream, so the ZipFile must stay
                    // open until the caller has finished with the reader.
                    loRetVal = new StreamReader(poZip.GetInputStream(loEntry));
                }
            }
            else
            {
                throw new Exception("file '" + psFQFilename + "' not found");
            }

            return loRetVal;
        }

        /// <summary>
        /// ZipEntry to MemoryStream
        /// </summary>
        /// <param name="poZipFile"></param>
        /// <param name="poZipEntry"></param>
        /// <returns></returns>
        public static MemoryStream ExtractEntryMemoryStream(ZipFile poZipFile, ZipEntry poZipEntry)
        {
            MemoryStream loRetVal = null;

            // Gets input stream
            using (Stream s=poZipFile.GetInputStream(poZipEntry) )
            {
                // Copies the entry from file to MemoryStream
                byte[] data = new byte[4096];
                MemoryStream ms = new MemoryStream();
                ICSharpCode.SharpZipLib.Core.StreamUtils.Copy(s, ms, data);
                // The stream is rewound so that the caller reads from the start; it is returned
                // open, and the caller owns it.
                ms.Position = 0;

                loRetVal = ms;
                return loRetVal;
            }
        }

        /// <summary>
        /// Extract the zip entry as bytes
        /// </summary>
        /// <param name="poZip"></param>
        /// <param name="psFQFilename"></param>
        /// <returns></returns>
        public static byte[] ExtractEntryBytes(ZipFile poZip, string psFQFilename)
        {
            // From Stream...
            byte[] loRetVal = null;

            loRetVal = null;

            // EntryExists also matches directory entries, but GetEntry does not, so a folder name
            // returns null here rather than throwing.
            if (EntryExists(poZip, psFQFilename))
            {
                ZipEntry loEntry = GetEntry(poZip, psFQFilename);
                if (loEntry != null)
                {
                    using (Stream s = poZip.GetInputStream(loEntry))
                    {
                        byte[] data = new byte[4096];
                        using (MemoryStream ms = new MemoryStream())
                        {// MS copy.
                            ICSharpCode.SharpZipLib.Core.StreamUtils.Copy(s, ms, data);
                            loRetVal = ms.ToArray();
                        }
                    }
                }
            }
            else
            {
                throw new Exception("file '" + psFQFilename + "' not found");
            }

            return loRetVal;
        }

        /// <summary>
        /// Convenience, lol
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        private static byte[] ReadAllBytes(BinaryReader reader)
        {
            using (var ms = new MemoryStream())
            {
                byte[] buffer = new byte[4097];
                int bytesRead;
                do
                {
                    bytesRead = reader.Read(buffer, 0, buffer.Length);
                    if (bytesRead > 0)
                        ms.Write(buffer, 0, bytesRead);
                } while (bytesRead != 0);

                return ms.ToArray();
            }
        }
    }
}
