using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using auditDAO.Queries;
using auditDAO.Records;
using RenviVik;
using ServiceInterchanger.Interchangers.Files.Gets;
using ServiceInterchanger.Interchangers.Files.Posts;
using ServiceInterchanger.Interchangers.Net.Complex;
using ServiceInterchanger.Interchangers.Net.Simple.Posts;

namespace AMEngine
{
    /// <summary>
    /// Subjects, archives, datasets and user groups as trees and groups.
    /// </summary>
    public partial class Engine
    {
        #region Subjects

        /// <summary>
        /// How many subject groups of this name the group poParentID holds (0: the name is free
        /// there).
        /// </summary>
        public int GetSubjectsGroupTreeSibling(string psName, Guid poParentID) =>
            AsList(new DAOReadSubjects().SendRequest(Where("name", psName, "parent", poParentID, "istgruppe", true))).Count;

        #endregion

        #region Datasets

        /// <summary>
        /// A new dataset group in the group poParentID.
        /// </summary>
        public void CreateDatasetsGroup(string psName, string psDescription, Guid poParentID)
        {
            Logging.TraceEnterMethods(this);
            new DAOCreateDatasets().SendRequest(new List<DatasetsRecord>
            {
                new DatasetsRecord
                {
                    ID = Guid.NewGuid(), Name = psName, Description = psDescription, Parent = poParentID, IsGroup = true,
                    CreatedBy = CurrentWinUser, ModifiedBy = CurrentWinUser
                }
            });
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// How many datasets of this name and kind (piType; 0 for groups) the group poParentID
        /// holds.
        /// </summary>
        public int GetDatasetTreeSibling(string psName, Guid poParentID, int piType) =>
            AsList(new DAOReadDatasets().SendRequest(Where("name", psName, "parent", poParentID, "typ", piType))).Count;

        #endregion

        #region Archives

        /// <summary>
        /// A new archive group in the group poParentID.
        /// </summary>
        public void CreateArchivesGroup(string psName, string psDescription, Guid poParentID)
        {
            Logging.TraceEnterMethods(this);
            new DAOCreateArchiveRecord().SendRequest(new List<ArchivesRecord>
            {
                new ArchivesRecord
                {
                    ID = Guid.NewGuid(), Name = psName, Description = psDescription, Parent = poParentID, IsGroup = true,
                    CreatedBy = CurrentWinUser, ModifiedBy = CurrentWinUser, StartDate = DateTime.Today, EndDate = DateTime.Today
                }
            });
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// The archive or archive group of this name in the group poParentID.
        /// </summary>
        public ArchivesRecord GetArchivesGroup(string psName, Guid poParentID) =>
            AsList(new DAOReadArchives().SendRequest(Where("name", psName, "parent", poParentID))).FirstOrDefault();

        /// <summary>
        /// How many archive groups of this name the group poParentID holds.
        /// </summary>
        public int GetArchivesGroupTreeSibling(string psName, Guid poParentID) =>
            AsList(new DAOReadArchives().SendRequest(Where("name", psName, "parent", poParentID, "istgruppe", true))).Count;

        /// <summary>
        /// The archives an assessment query selects. Archives keep the subject by its name, so a
        /// condition on the subject's ID ("id_gegenstand") asks for that name.
        /// </summary>
        public List<ArchivesRecord> GetArchives4Report(Query poQuery)
        {
            Logging.TraceEnterMethods(this);
            Query loQuery = new Query();
            foreach (WhereCondition loHead in poQuery.OrConditions)
            {
                WhereCondition loLast = null;
                for (WhereCondition loCondition = loHead; loCondition != null; loCondition = loCondition.AndCondition)
                {
                    WhereCondition loCopy = new WhereCondition(loCondition.ColumnName, loCondition.Operator, loCondition.Value);
                    if (string.Equals(loCondition.ColumnName, "id_gegenstand", StringComparison.OrdinalIgnoreCase))
                    {
                        SubjectsRecord loSubject = DAOReadSubject((Guid)loCondition.Value);
                        loCopy = new WhereCondition("gegenstand", loCondition.Operator, loSubject?.Name ?? "");
                    }
                    if (loLast == null) loQuery.OrConditions.Add(loCopy);
                    else loLast.And(loCopy);
                    loLast = loCopy;
                }
            }
            List<ArchivesRecord> loRecords = AsList(new DAOReadArchives().SendRequest(loQuery)).Where(a => !a.IsGroup).ToList();
            Logging.TraceLeaveMethods(this);
            return loRecords;
        }

        /// <summary>
        /// The files stored with an archive: "system files|customer files", each part ";"-separated.
        /// </summary>
        public string GetAdditionalArchiveFiles(Guid poArchiveID)
        {
            Logging.TraceEnterMethods(this);
            string lsFiles = new GetAdditionalArchiveFilenames().SendRequest(poArchiveID);
            Logging.TraceLeaveMethods(this);
            return lsFiles;
        }

        /// <summary>
        /// Adds a file to an archive's (customer) files.
        /// </summary>
        public void UploadArchiveFile(string psFQFilename, Guid poArchiveID)
        {
            Logging.TraceEnterMethods(this);
            new UploadArchiveFile().SendRequest(psFQFilename, poArchiveID);
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Saves the archive's file psStoredFilename (a system or a customer file) as psTargetFilename
        /// in psTargetFolder, or removes it from the archive (pbDelete).
        /// </summary>
        public void DownloadOrDeleteArchiveFile(Guid poArchiveID, string psStoredFilename, string psTargetFilename, string psTargetFolder, bool pbIsSystemFile, bool pbDelete = false)
        {
            Logging.TraceEnterMethods(this);
            if (pbDelete)
            {
                new DeleteArchiveFile().SendRequest(psStoredFilename, poArchiveID, pbIsSystemFile);
                Logging.TraceLeaveMethods(this);
                return;
            }
            // The service hands out files below its file root; the archives lie in its archive
            // folder as <archive id>\system\ or \customer\<file>.
            ReceiveFileInterchanger loReceiver = new ReceiveFileInterchanger();
            loReceiver.RemoteFilename = csServiceArchivesFolder + "\\" + loReceiver.GetArchivFilename(poArchiveID, psStoredFilename, pbIsSystemFile);
            loReceiver.LocalFilePath = Path.Combine(psTargetFolder, psTargetFilename);
            loReceiver.SendRequest();
            Logging.TraceLeaveMethods(this);
        }

        #endregion

        #region User groups and template licences

        /// <summary>
        /// A new user group with the ID poID.
        /// </summary>
        public UsergroupsRecord CreateNewUserGroup(Guid poID, string psName, string psDescription)
        {
            Logging.TraceEnterMethods(this);
            UsergroupsRecord loRecord = new UsergroupsRecord { ID = poID, Name = psName, Description = psDescription };
            new DAOCreateUsergroups().SendRequest(new List<UsergroupsRecord> { loRecord });
            Logging.TraceLeaveMethods(this);
            return loRecord;
        }

        /// <summary>
        /// The users the vendor template licences of this template (same template and vendor
        /// binding) are granted to.
        /// </summary>
        public List<UsersRecord> GetLicensedTemplateUsers(TemplatesRecord poTemplate)
        {
            Logging.TraceEnterMethods(this);
            List<UsersRecord> loUsers = new List<UsersRecord>();
            List<VendortemplatesRecord> loLicences = DAOReadAllVendorTemplates();
            if (loLicences != null)
            {
                HashSet<Guid> loUserIDs = new HashSet<Guid>();
                foreach (VendortemplatesRecord loLicence in loLicences.Where(v =>
                             string.Equals(v.BindingTemplate ?? "", poTemplate.BindingTemplate ?? "", StringComparison.OrdinalIgnoreCase)
                             && string.Equals(v.BindingVendor ?? "", poTemplate.BindingVendor ?? "", StringComparison.OrdinalIgnoreCase)))
                {
                    foreach (VendortemplateUserRecord loLicenceUser in DAOReadVendortemplateUsers(loLicence.ID))
                    {
                        loUserIDs.Add(loLicenceUser.idUser);
                    }
                }
                loUsers = DAOReadAllUsers().Where(u => loUserIDs.Contains(u.ID)).ToList();
            }
            Logging.TraceLeaveMethods(this);
            return loUsers;
        }

        #endregion
    }
}
