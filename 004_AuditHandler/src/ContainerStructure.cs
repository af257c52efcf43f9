/*
 * Defines the folder layout of a container archive and turns logical names into zip entry paths.
 * Each SpecialEntries value maps to a fixed file name and to the DataAE or DataAM folder, and each
 * ContainerFolders value maps to a slash-separated path under Data. The public add, exists,
 * extract and delete helpers build their path through BuildZipEntryPath, then call the BaseZipFile
 * passed in, so the caller owns opening and closing the archive. The static ZipImplementation
 * field picks the zip backend that Open and Create use for every later call in the process.
 */
using System;
using System.IO;
using System.Text;
using AEZip;
using NLog;

namespace AuditHandler
{
    public sealed class ContainerStructure
    {
        private static Logger moLogger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Read on each Open and Create call; a value outside the enum falls back to ProDotNetZip
        /// there.
        /// </summary>
        public static ZipImplementations ZipImplementation = ZipImplementations.ProDotNetZip;

        /// <summary>
        /// Each value maps to one path in GetContainerFolderName; the attachment, build and table
        /// folders all sit below Data/AE.
        /// </summary>
        public enum ContainerFolders
        {
            //Subfolder in die die Daten abgelegt werden
            DataAM,
            DataAE,
            CustomTables,

            //Subfolder Filename to Copy !!!!!
            AttachmentsDeveloper,
            AttachmentsManager,
            AttachmentsReporter,

            //Subsections in der die Testergebnisse abgelegt werden
            //2018-04-08 Projects
            BuildCharts,
            BuildDocuments
        }

        #region private Functions ==========================
        private static string GetSpecialEntryName(SpecialEntries peSpecialEntry)
        {
            // These names are fixed strings inside the archive; changing one makes entries written
            // under the old name unreachable through the special-entry helpers.
            switch (peSpecialEntry)
            {
                //AE
                case SpecialEntries.AE_ClassTree:
                    return "Classtree.xml";
                case SpecialEntries.AE_BookmarkTree:
                    return "Bookmarktree.xml";
                case SpecialEntries.AE_MetaData:
                    return "MetaData.xml";

                //AM
                case SpecialEntries.AM_TimeEntryRecords:
                    return "TimeEntryRecords.xml";


                //2015-08-28 Dialogs in eigenem Abschnitt im Container speichern.
                case SpecialEntries.AE_DialogTree:
                    return "Dialogtree.xml";

                //2015-08-28 Datastore in eigenem Abschnitt im Container speichern. Vorher: Auditdescription
                case SpecialEntries.AE_DataStore:
                    return "Datastore.xml";

                //2016-01-21 Eigener Abschnitt für die XML Datei mit den Urioldaten
                case SpecialEntries.AE_DocumentTree:
                    return "Documenttree.xml";


                //2018-01-26 setUserContainer
                case SpecialEntries.AM_UserRecords:
                    return "Users.xml";
                case SpecialEntries.AM_AssessmentRecord:
                    return "Assessment.xml";
                case SpecialEntries.AM_TemplateRecord:
                    return "Template.xml";
                case SpecialEntries.AM_SubjectRecord:
                    return "Subject.xml";

                case SpecialEntries.AM_UsergroupRecords:
                    return "UsergroupRecords.xml";
                case SpecialEntries.AM_UsergroupUserRecords:
                    return "UsergroupUserRecords.xml";
                case SpecialEntries.AM_AssessmentUserRecords:
                    return "AssessmentUserRecords.xml";
                case SpecialEntries.AM_AssessmentUsergroupRecords:
                    return "AssessmentUsergroupRecords.xml";

                default:
                    throw new Exception("Der angegebene SpecialEntry ist nicht definiert");
            }
        }

        /// <summary>
        /// Each listed AE_ value goes to Data/AE and each AM_ value to Data/AM; combined with its
        /// name, AE_MetaData resolves to "Data/AE/MetaData.xml". Any other value throws.
        /// </summary>
        private static ContainerFolders GetSpecialEntryFolder(SpecialEntries peSpecialEntry)
        {
            switch (peSpecialEntry)
            {
                case SpecialEntries.AE_DataStore:
                case SpecialEntries.AE_DocumentTree:
                case SpecialEntries.AE_ClassTree:
                case SpecialEntries.AE_DialogTree:
                case SpecialEntries.AE_BookmarkTree:
                case SpecialEntries.AE_MetaData:
                    return ContainerFolders.DataAE;


                case SpecialEntries.AM_TimeEntryRecords:
                case SpecialEntries.AM_AssessmentRecord:
                case SpecialEntries.AM_TemplateRecord:
                case SpecialEntries.AM_SubjectRecord:
                case SpecialEntries.AM_UserRecords:
                case SpecialEntries.AM_UsergroupRecords:
                case SpecialEntries.AM_UsergroupUserRecords:
                case SpecialEntries.AM_AssessmentUserRecords:
                case SpecialEntries.AM_AssessmentUsergroupRecords:
                    return ContainerFolders.DataAM;





                default:
                    throw new Exception("Für den angegebene SpecialEntry ist kein Folder definiert");
            }
        }

        /// <summary>
        /// The paths use forward slashes and no trailing slash; BuildZipEntryPath and
        /// BuildZipFolderPath add the separator.
        /// </summary>
        private static string GetContainerFolderName(ContainerFolders peContainerFolder)
        {
            switch (peContainerFolder)
            {
                case ContainerFolders.DataAM:
                    return "Data/AM";
                case ContainerFolders.DataAE:
                    return "Data/AE";
                case ContainerFolders.CustomTables:
                    return "Data/AE/Tables";
                case ContainerFolders.AttachmentsDeveloper:
                    return "Data/AE/Attachments/Developer";
                case ContainerFolders.AttachmentsManager:
                    return "Data/AE/Attachments/Manager";
                case ContainerFolders.AttachmentsReporter:
                    return "Data/AE/Attachments/Reporter";
                case ContainerFolders.BuildCharts:
                    return "Data/AE/Build/Charts";
                case ContainerFolders.BuildDocuments:
                    return "Data/AE/Build/Documents";
                default:
                    throw new Exception("Der angegebene Folder ist nicht definiert");
            }
        }

        //*****************************************************************************************************
        //******************************** DELET ENTRY/FILE ***************************************************
        //*****************************************************************************************************
        public static void DeleteSpecialEntry(BaseZipFile poZip, ContainerFolders peContainerFolder, SpecialEntries peSpecialEntry)
        {
            // The folder comes from the caller, not from GetSpecialEntryFolder, so it must match
            // the folder the entry was written to (for example, DataAE for AE_MetaData), or a
            // different path is targeted.
            poZip.DeleteEntry(BuildZipEntryPath(peContainerFolder, GetSpecialEntryName(peSpecialEntry)));
        }






        //*****************************************************************************************************
        //******************************** PATH BUILDER *******************************************************
        //*****************************************************************************************************
        private static string BuildZipEntryPath(ContainerFolders peFolderFilename, string psEntryName)
        {
            // Strips leading and trailing slashes, then keeps only the file name, so any directory
            // part is dropped and the entry lands directly in the folder: "/sub/Report.pdf" with
            // AttachmentsManager becomes "Data/AE/Attachments/Manager/Report.pdf".
            return GetContainerFolderName(peFolderFilename) + "/" + System.IO.Path.GetFileName(
                psEntryName.Trim(new char[] { '/' }).Trim(new char[] { '\\' }));
        }
        /// <summary>
        /// The trailing slash marks a folder entry, the form used both when Create adds folders and
        /// when IsValidContainer checks them.
        /// </summary>
        private static string BuildZipFolderPath(ContainerFolders peFolderFilename)
        {
            return GetContainerFolderName(peFolderFilename) + "/";
        }




        //***********************************************************************************************************
        //******************************** ENTRY/FILE EXISTS ********************************************************
        //***********************************************************************************************************
        public static bool SpecialEntryExists(BaseZipFile poZip, SpecialEntries peSpecialEntry)
        {
            // Looks up the entry at the folder and name the special entry maps to; a value with no
            // mapping throws instead of returning false.
            return EntryExists(poZip, GetSpecialEntryFolder(peSpecialEntry), GetSpecialEntryName(peSpecialEntry));
        }
        /// <summary>
        /// BuildZipEntryPath reduces the name to its file name, so names that differ only in a
        /// directory part check the same entry.
        /// </summary>
        public static bool EntryExists(BaseZipFile poZip, ContainerFolders peFolderFilename, string psEntryName)
        {
            return poZip.EntryExists(BuildZipEntryPath(peFolderFilename, psEntryName));
        }




        //***********************************************************************************************************
        //******************************** ADD ENTRY/FILE ***********************************************************
        //***********************************************************************************************************
        public static bool AddSpecialEntryString(BaseZipFile poZip, SpecialEntries peSpecialEntry, DateTime pdTimeStamp, string psContent)
        {
            // The folder and the file name both come from the special entry; AddEntryString stores
            // the content as UTF-8 bytes, and the result is whatever the zip backend reports.
            return AddEntryString(poZip, GetSpecialEntryFolder(peSpecialEntry), GetSpecialEntryName(peSpecialEntry), pdTimeStamp, psContent);
        }
        public static bool AddEntryString(BaseZipFile poZip, ContainerFolders peContainerFolder, string psEntryName, DateTime pdTimeStamp, string psContent)
        {
            return poZip.AddEntryBytes(BuildZipEntryPath(peContainerFolder, psEntryName), pdTimeStamp, Encoding.UTF8.GetBytes(psContent));
        }
        /// <summary>
        /// Reads the whole source file into memory and stores it under psEntryName, so the name
        /// inside the container need not match the source file's name.
        /// </summary>
        public static bool AddEntryFile(BaseZipFile poZip, ContainerFolders peContainerFolder, string psEntryName, DateTime pdTimeStamp, string psFilenameToSave)
        {
            return poZip.AddEntryBytes(BuildZipEntryPath(peContainerFolder, psEntryName), pdTimeStamp, File.ReadAllBytes(psFilenameToSave));
        }




        //*****************************************************************************************************
        //******************************** EXTRACT ************************************************************
        //*****************************************************************************************************
        public static string ExtractSpecialEntryString(BaseZipFile poZip, SpecialEntries peSpecialEntry)
        {
            // Both the folder and the name come from the special entry; turning the bytes into a
            // string is left to the backend.
            return poZip.ExtractEntryString(BuildZipEntryPath(GetSpecialEntryFolder(peSpecialEntry), GetSpecialEntryName(peSpecialEntry)));
        }
        public static StreamReader ExtractSpecialEntryStream(BaseZipFile poZip, SpecialEntries peSpecialEntry)
        {
            return poZip.ExtractEntryStream(BuildZipEntryPath(GetSpecialEntryFolder(peSpecialEntry), GetSpecialEntryName(peSpecialEntry)));
        }


        //*****************************************************************************************************
        //******************************** IS_VALID_CONTAINER *************************************************
        //*****************************************************************************************************
        public static bool IsValidContainer(BaseZipFile poZip)
        {
            Boolean lbBackValue = false;

            lbBackValue = false;
            // Only the two main data folders decide validity; the attachment and build folders are
            // not checked.
            if (
                (poZip.FolderExists(BuildZipFolderPath(ContainerFolders.DataAE))) &&
                (poZip.FolderExists(BuildZipFolderPath(ContainerFolders.DataAM))))
            {
                return true;
            }

            return lbBackValue;
        }












        //***********************************************************************************************************
        //******************************** ARRANGEMENT **************************************************************
        //***********************************************************************************************************
        public static BaseZipFile Open(string psZipFilename, string psPassword = "")
        {
            // Picks the backend from ZipImplementation, with ProDotNetZip as the fallback, then
            // opens the file. The caller owns the returned open archive and closes or disposes it,
            // as ContainerIntegrity does with using.
            BaseZipFile loZip = null;

            //2018-08-24
            if (ZipImplementation == ZipImplementations.ProDotNetZip)
                loZip = new ProDotNetZipFile();
            else if (ZipImplementation == ZipImplementations.SharpZipLib)
                loZip = new SharpZipLibFile();
            else
                loZip = new ProDotNetZipFile();

            loZip.Open(psZipFilename, psPassword);

            return loZip;
        }
        /// <summary>
        /// Returns false without writing when the name is blank, or when the file exists and
        /// pbOverwrite is false; otherwise it writes a new container and returns true.
        /// </summary>
        public static bool Create(string psFQContainerFilename, bool pbOverwrite)
        {
            Boolean lbBackValue = false;

            lbBackValue = false;


            // Starts as true, so a file that does not exist yet is created; only an existing file
            // with pbOverwrite false turns it off.
            Boolean lbCreateIt = true;

            ValbeTo.Logging.TraceEnterMethods();


            //Already exists?
            if (!String.IsNullOrWhiteSpace(psFQContainerFilename))
            {
                if (File.Exists(psFQContainerFilename))
                {
                    if (pbOverwrite == true)
                        lbCreateIt = true;
                    else
                        lbCreateIt = false;
                }

                if (lbCreateIt == true)
                {
                    //2018-08-24
                    BaseZipFile loZip = null;
                    // Makes the same backend choice as Open, so the container is written by the
                    // backend later used to read it, unless ZipImplementation changes in between.
                    if (ZipImplementation == ZipImplementations.ProDotNetZip)
                        loZip = new ProDotNetZipFile();
                    else if (ZipImplementation == ZipImplementations.SharpZipLib)
                        loZip = new SharpZipLibFile();
                    else
                        loZip = new ProDotNetZipFile();


                    //Erzeugen + sofort wieder schließen
                    loZip.Create(psFQContainerFilename, true, "");

                    //Jetzt neu öffnen!
                    loZip.Open(psFQContainerFilename, "");

                    //HAUPTORDNER
                    loZip.CreateFolderEntry(BuildZipFolderPath(ContainerFolders.DataAE));
                    // Together with Data/AE/ above, this folder is what makes the archive pass
                    // IsValidContainer.
                    loZip.CreateFolderEntry(BuildZipFolderPath(ContainerFolders.DataAM));

                    //UNTERORDNER
                    loZip.CreateFolderEntry(BuildZipFolderPath(ContainerFolders.AttachmentsReporter));
                    loZip.CreateFolderEntry(BuildZipFolderPath(ContainerFolders.AttachmentsManager));
                    loZip.CreateFolderEntry(BuildZipFolderPath(ContainerFolders.AttachmentsDeveloper));
                    loZip.CreateFolderEntry(BuildZipFolderPath(ContainerFolders.BuildCharts));
                    loZip.CreateFolderEntry(BuildZipFolderPath(ContainerFolders.BuildDocuments));

                    // The archive is closed before returning, so callers reopen it with Open to
                    // add entries.
                    loZip.Close();

                    lbBackValue = true;
                }
            }

            ValbeTo.Logging.TraceLeaveMethods();
            return lbBackValue;
        }






        //*****************************************************************************************************
        //******************************** SONSTIGES **********************************************************
        //*****************************************************************************************************
        public enum SpecialEntries
        {
            //Container Specials
            AE_DataStore,                 //Audit Datenbank
            AE_DocumentTree,              //Uri index
            AE_ClassTree,                 //Index-Tree Classificator
            AE_DialogTree,                //Index-Tree Dialog
            AE_BookmarkTree,              //Index-Tree Bookmark
            /// <summary>
            /// The three report values have no case in GetSpecialEntryName or
            /// GetSpecialEntryFolder, so passing them to any special-entry helper throws.
            /// </summary>
            AE_Report_Preview_Template,   //Definition Reportcomponents
            AE_Report_Final_Template,     //Template-Reportcomponents
            AE_Report_Final_Document,     //Dokument-Reportcomponents
            AE_MetaData,                  //Metadaten
            //Production Specials
            AM_TimeEntryRecords,
            AM_AssessmentRecord,
            AM_TemplateRecord,
            AM_SubjectRecord,
            AM_UserRecords,
            AM_UsergroupRecords,
            AM_UsergroupUserRecords,
            AM_AssessmentUserRecords,
            AM_AssessmentUsergroupRecords
        }




        /// <summary>
        /// Selects the class that Open and Create instantiate: ProDotNetZipFile or SharpZipLibFile.
        /// </summary>
        public enum ZipImplementations
        {
            SharpZipLib = 0,
            ProDotNetZip = 1,
        }




        /// <summary>
        /// Holds one entry's name, full path, size in bytes and last write time.
        /// </summary>
        public class EntryInfo
        {
            public string EntryName;
            public string EntryFullName;
            public long SizeBytes;
            public DateTime LastWriteTime;
        }
        #endregion
    }
}
