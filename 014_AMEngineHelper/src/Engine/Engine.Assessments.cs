using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using AMEngine.Helper;
using auditDAO.Records;
using RenviVik;
using ServiceInterchanger.Interchangers.Files.Gets;
using ServiceInterchanger.Interchangers.Net.Complex;
using ServiceInterchanger.Interchangers.Net.Simple.Posts;

namespace AMEngine
{
    /// <summary>
    /// Assessments and their containers on the service.
    /// </summary>
    public partial class Engine
    {
        #region State

        public void ActivateAssessment(AssessmentsRecord poAR) => SetAssessmentState(poAR, AssessmentsRecord.AssessmentState.Activated);

        public void DeactivateAssessment(AssessmentsRecord poAR) => SetAssessmentState(poAR, AssessmentsRecord.AssessmentState.Stopped);

        /// <summary>
        /// Completes the assessment: it can no longer be worked on, only archived.
        /// </summary>
        public void LockAssessment(AssessmentsRecord poAR) => SetAssessmentState(poAR, AssessmentsRecord.AssessmentState.Completed);

        /// <summary>
        /// Writes the new state into the assessment as stored (not the caller's copy, which may be
        /// older) and into poAR.
        /// </summary>
        private void SetAssessmentState(AssessmentsRecord poAR, AssessmentsRecord.AssessmentState peState)
        {
            Logging.TraceEnterMethods(this);
            AssessmentsRecord loStored = DAOReadAssessmentById(poAR.ID);
            if (loStored == null)
            {
                throw new Exception(string.Format("INF_Der Prüfungsdatensatz mit der ID  '{0}' wurde gelöscht.", poAR.ID));
            }
            loStored.State = peState;
            loStored.ModifiedBy = CurrentWinUser;
            DAOUpdateAssessments(new List<AssessmentsRecord> { loStored }, true);
            poAR.State = peState;
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Moves a completed assessment into the archive: an archive entry keeps its data (dates,
        /// subject, template, counters, and per user the name, login, assigned questions and
        /// booked hours) and its container as the archive's system file "&lt;id&gt;.aec", then the
        /// assessment is deleted on the service.
        /// </summary>
        public void ArchiveAssessment(AssessmentsRecord poAR)
        {
            Logging.TraceEnterMethods(this);
            AssessmentsRecord loAR = DAOReadAssessmentById(poAR.ID);
            if (loAR == null)
            {
                throw new Exception(string.Format("INF_Der Prüfungsdatensatz mit der ID  '{0}' wurde gelöscht.", poAR.ID));
            }

            List<TimeEntriesRecord> loTimeEntries = DAOReadTimeEntries(loAR.ID).Where(t => !t.DeletedFlag).ToList();
            List<string> loUserInfos = new List<string>();
            foreach (AssessmentUserRecord loAUR in DAOReadAssessmentUsers(loAR.ID))
            {
                UsersRecord loUser = DAOReadUser(loAUR.idUser);
                if (loUser == null) continue;
                double ldHours = loTimeEntries.Where(t => t.UserID == loUser.ID).Sum(t => t.Hours);
                loUserInfos.Add(string.Join(";", loUser.Name, loUser.WinLogin, loAUR.VarsUserAssigned, ldHours));
            }

            ArchivesRecord loArchive = new ArchivesRecord
            {
                ID = loAR.ID,
                Name = loAR.Name,
                Description = loAR.Description,
                IsGroup = false,
                Parent = Guid.Empty,
                CreatedBy = CurrentWinUser,
                ModifiedBy = CurrentWinUser,
                StartDate = loAR.StartDate,
                EndDate = loAR.EndDate,
                Subject = loAR.Subject,
                TemplateName = loAR.TemplateName,
                TemplateVersion = loAR.TemplateVersion,
                TemplateIdentity = loAR.TemplateIdentity,
                UserInfos = string.Join("|", loUserInfos),
                ActiveVariablesTotal = loAR.ActiveVariablesTotal,
                ActiveVariablesUnassigned = loAR.ActiveVariablesUnassigned,
                ActiveVariablesUserAssigned = loAR.ActiveVariablesUserAssigned,
                ActiveVariablesImportAssigned = loAR.ActiveVariablesImportAssigned,
                ActiveVariablesOptional = loAR.ActiveVariablesOptional,
                ActiveNotesCount = loAR.ActiveNotesCount,
                ActiveReferencesCount = loAR.ActiveReferencesCount,
                ActiveAdaptionNodesCount = loAR.ActiveAdaptionNodesCount,
                ActiveAdaptionFlagsCount = loAR.ActiveAdaptionFlagsCount
            };
            string lsTempDir = AppHandler.SystemSettings.ResolvedApplicationTempDir;
            Directory.CreateDirectory(lsTempDir);
            string lsContainerFile = Path.Combine(lsTempDir, loAR.ID + "." + AppHandler.BrandingSettings.ApplicationsFileExtension);
            CheckOutAssessmentContainer(loAR.ID, lsContainerFile);
            try
            {
                new DAOCreateArchiveRecord().SendRequest(new List<ArchivesRecord> { loArchive });
                new ServiceInterchanger.Interchangers.Files.Posts.UploadArchiveFile().SendRequest(lsContainerFile, loArchive.ID, true);
            }
            finally
            {
                File.Delete(lsContainerFile);
            }
            DeleteAssessment(loAR.ID);
            Logging.TraceLeaveMethods(this);
        }

        #endregion

        #region Containers

        /// <summary>
        /// A new assessment of the subject poSubjectID from the template poTemplateID (the service
        /// copies the template's container and assigns its users). For the assessment dialog.
        /// </summary>
        public AssessmentsRecord CreateAssessment(DateTime pdStartDate, DateTime pdEndDate, string psName, string psDescription, Guid poTemplateID, Guid poSubjectID)
        {
            Logging.TraceEnterMethods(this);
            CreateAssessment loInterchanger = new CreateAssessment();
            AssessmentsRecord loNew = null;
            RunLocked(loInterchanger.GetLockChain(moSessionID, CurrentWinUser, JobLockDuration, poTemplateID),
                      () => loNew = loInterchanger.SendRequest(moSessionID, pdStartDate, pdEndDate, psName, psDescription, poTemplateID.ToString(), poSubjectID.ToString()));
            Logging.TraceLeaveMethods(this);
            return loNew;
        }

        /// <summary>
        /// Deletes the assessment (record and container) on the service.
        /// </summary>
        public void DeleteAssessment(Guid poAssessmentID)
        {
            Logging.TraceEnterMethods(this);
            DeleteAssessment loInterchanger = new DeleteAssessment();
            RunLocked(loInterchanger.GetLockChain(moSessionID, CurrentWinUser, JobLockDuration, poAssessmentID),
                      () => loInterchanger.SendRequest(moSessionID, poAssessmentID));
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// A new assessment named psName with the content of the assessment poAssessmentID.
        /// </summary>
        public AssessmentsRecord CopyAsNewAssessment(Guid poAssessmentID, string psName)
        {
            Logging.TraceEnterMethods(this);
            CopyAsNewAssessment loInterchanger = new CopyAsNewAssessment();
            AssessmentsRecord loNew = null;
            RunLocked(loInterchanger.GetLockChain(moSessionID, CurrentWinUser, JobLockDuration, poAssessmentID),
                      () => loNew = loInterchanger.SendRequest(moSessionID, poAssessmentID, psName));
            Logging.TraceLeaveMethods(this);
            return loNew;
        }

        /// <summary>
        /// Counts the statistics of the copy poCopyID that CopyAsNewAssessment made. A copy they
        /// can't be counted for (its container can't be compiled) is deleted again, so that a
        /// refused Copy leaves no half-made assessment.
        /// </summary>
        public AssessmentsRecord RecalcCopyStatistics(Guid poCopyID)
        {
            try
            {
                return RecalcAssessmentStatistics(poCopyID, true);
            }
            catch
            {
                DeleteAssessment(poCopyID);
                throw;
            }
        }

        /// <summary>
        /// Copies the assessment's container (and its history) into the service's temp folder;
        /// returns the copy's file name there.
        /// </summary>
        public string CreateAssessmentWorkingCopy(Guid poAssessmentID)
        {
            Logging.TraceEnterMethods(this);
            string lsWorkingCopy = new CreateAssessmentWorkingCopies().SendRequest(poAssessmentID);
            Logging.TraceLeaveMethods(this);
            return lsWorkingCopy;
        }

        /// <summary>
        /// Puts the container file psFQReplacementFile in place of the assessment's container by
        /// way of its working copy.
        /// </summary>
        public void ReplaceAssessmentContainerWC(string psFQReplacementFile, Guid poAssessmentID, string psWorkingCopyFileName, bool pbIsAssessmentReplacement)
        {
            Logging.TraceEnterMethods(this);
            new ReplaceAssessmentContainerWC().SendRequest(psFQReplacementFile, poAssessmentID, psWorkingCopyFileName, pbIsAssessmentReplacement);
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Hands the assessment's history (zip) to the service as the history of the working copy
        /// psWorkingCopyFileName.
        /// </summary>
        public void UploadAssessmentHistoryWC(string psFQHistoryFile, string psWorkingCopyFileName)
        {
            Logging.TraceEnterMethods(this);
            // The service names the working copy's history after the working copy.
            new ServiceInterchanger.Interchangers.Files.Posts.UploadHistoryWC().SendRequest(psFQHistoryFile, Guid.Parse(Path.GetFileNameWithoutExtension(psWorkingCopyFileName)));
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Makes the working copy (and its history) the assessment's container again; the service
        /// counts its statistics anew and brings its user tables up to date.
        /// </summary>
        public string RestoreAssessmentWorkingCopy(Guid poAssessmentID, string psWorkingCopyFileName)
        {
            Logging.TraceEnterMethods(this);
            string lsResult = new RestoreAssessmentWorkingCopy().SendRequest(poAssessmentID, psWorkingCopyFileName, true);
            Logging.TraceLeaveMethods(this);
            return lsResult;
        }

        /// <summary>
        /// Saves the assessment's container as psFQFilename for work outside the manager.
        /// </summary>
        public void CheckOutAssessmentContainer(Guid poAssessmentID, string psFQFilename)
        {
            Logging.TraceEnterMethods(this);
            CheckOutAssessmentContainer loInterchanger = new CheckOutAssessmentContainer();
            RunLocked(loInterchanger.GetLockChain(moSessionID, CurrentWinUser, JobLockDuration, poAssessmentID),
                      () => loInterchanger.SendRequest(moSessionID, poAssessmentID, psFQFilename));
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Saves the assessment's history (the zip of its change logs) as psFQFilename. The history
        /// comes with a working copy of the assessment, which pbDeleteWorkingCopy removes again.
        /// </summary>
        public void DownloadAssessmentHistory(Guid poAssessmentID, string psFQFilename, bool pbDeleteWorkingCopy)
        {
            Logging.TraceEnterMethods(this);
            string lsWorkingCopy = CreateAssessmentWorkingCopy(poAssessmentID);
            try
            {
                DownloadWorkingCopyHistory(lsWorkingCopy, psFQFilename);
            }
            finally
            {
                if (pbDeleteWorkingCopy)
                {
                    DeleteTempFile(lsWorkingCopy);
                    DeleteTempFile(WorkingCopyHistory(lsWorkingCopy));
                }
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Saves the history that came with the working copy psWorkingCopy (see
        /// CreateAssessmentWorkingCopy) as psFQFilename.
        /// </summary>
        public void DownloadWorkingCopyHistory(string psWorkingCopy, string psFQFilename)
        {
            ReceiveFileInterchanger loReceiver = new ReceiveFileInterchanger();
            loReceiver.RemoteFilename = csServiceTempFolder + "\\" + WorkingCopyHistory(psWorkingCopy);
            loReceiver.LocalFilePath = psFQFilename;
            loReceiver.SendRequest();
        }

        // The history copy has the working copy's name with the history extension.
        private static string WorkingCopyHistory(string psWorkingCopy) => Path.GetFileNameWithoutExtension(psWorkingCopy) + ".awh";

        /// <summary>
        /// Counts the assessment's variables, notes, references... anew and stores the counters.
        /// </summary>
        public AssessmentsRecord RecalcAssessmentStatistics(Guid poAssessmentID, bool pbCheckPrerequisites)
        {
            Logging.TraceEnterMethods(this);
            AssessmentsRecord loAR = new RecalcAssessmentStatistics().SendRequest(poAssessmentID, pbCheckPrerequisites);
            Logging.TraceLeaveMethods(this);
            return loAR;
        }

        /// <summary>
        /// Counts the assessment's variables per user and user group anew.
        /// </summary>
        public void RecalcAssessmentUserStatistics(Guid poAssessmentID, bool pbCheckPrerequisites, bool pbCalcServiceCounters)
        {
            Logging.TraceEnterMethods(this);
            new RecalcAssessmentUserStatistics().SendRequest(poAssessmentID, pbCheckPrerequisites, pbCalcServiceCounters);
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Brings the users and user groups in the assessment's container up to date.
        /// </summary>
        public void UpdateContainerPermissions(Guid poAssessmentID)
        {
            Logging.TraceEnterMethods(this);
            new UpdateContainerPermissions().SendRequest(poAssessmentID);
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// The points of the working copy's class tree a value set can be merged into.
        /// </summary>
        public List<AuditData.Merge.Series.ValuesSeriesMergePoint> GetMergeTargetInfosFromAssessmentWC(Guid poAssessmentID, string psWorkingCopyFileName)
        {
            Logging.TraceEnterMethods(this);
            List<AuditData.Merge.Series.ValuesSeriesMergePoint> loInfos = new GetMergeTargetInfosFromAssessmentWC().SendRequest(poAssessmentID, psWorkingCopyFileName);
            Logging.TraceLeaveMethods(this);
            return loInfos;
        }

        /// <summary>
        /// The assessment's final report: its document tree built into a Word document on the
        /// Word template psFQDotx, saved in the download folder as "&lt;name&gt;.docx". Returns the
        /// document's file name.
        /// </summary>
        public string BuildFinalReport(Guid poAssessmentID, string psName, string psFQDotx, IWin32Window poOwner)
        {
            Logging.TraceEnterMethods(this);
            PritaNex.SystemSettings loSettings = AppHandler.SystemSettings;
            string lsContainerFile = GetTempFileName("." + AppHandler.BrandingSettings.ApplicationsFileExtension);
            string lsDocxFile = Path.Combine(loSettings.ResolvedApplicationDownloadDir, psName.CleanInvalidFilenameChars('_') + ".docx");
            Directory.CreateDirectory(loSettings.ResolvedApplicationDownloadDir);

            DownloadAssessmentWC loInterchanger = new DownloadAssessmentWC();
            RunLocked(loInterchanger.GetLockChain(moSessionID, CurrentWinUser, JobLockDuration, poAssessmentID),
                      () => loInterchanger.SendRequest(moSessionID, poAssessmentID, lsContainerFile));
            try
            {
                using (AuditHandler.Container loContainer = new AuditHandler.Container())
                {
                    loContainer.LoadContainer(false, lsContainerFile, true, poOwner as Form);
                    loContainer.CreateWordDOCX(false, false, loContainer.DocumentTreeHandler.RootNode, psFQDotx, lsDocxFile,
                                               loSettings.ResolvedApplicationTempDir, loSettings.ResolvedApplicationTemplatesDir,
                                               loSettings.ResolvedCustomTemplatesDir, null);
                }
            }
            finally
            {
                File.Delete(lsContainerFile);
            }
            Logging.TraceLeaveMethods(this);
            return lsDocxFile;
        }

        #endregion
    }
}
