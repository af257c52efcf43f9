using System;
using System.Collections.Generic;
using System.Linq;
using auditDAO.Records;
using RenviVik;
using ServiceInterchanger.Interchangers.Files.Gets;
using ServiceInterchanger.Interchangers.Files.Posts;
using ServiceInterchanger.Interchangers.Net.Complex;
using ServiceInterchanger.Interchangers.Net.Simple.Posts;

namespace AMEngine
{
    /// <summary>
    /// Templates, time entries and appointment series.
    /// </summary>
    public partial class Engine
    {
        #region Templates

        /// <summary>
        /// Installs the template container file on the service; with pbIsReplacement in place of
        /// the template poOldTemplateID.
        /// </summary>
        public void InstallTemplateContainer(string psFQFilename, bool pbIsReplacement, DateTime pdDownloadDate, Guid poOldTemplateID)
        {
            Logging.TraceEnterMethods(this);
            InstallTemplateContainer loInterchanger = new InstallTemplateContainer();
            RunLocked(loInterchanger.GetLockChain(moSessionID, CurrentWinUser, JobLockDuration, pbIsReplacement, poOldTemplateID),
                      () => loInterchanger.SendRequest(moSessionID, psFQFilename, pbIsReplacement, pdDownloadDate, poOldTemplateID));
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Removes the template (record and container) from the service.
        /// </summary>
        public void UninstallTemplate(Guid poTemplateID)
        {
            Logging.TraceEnterMethods(this);
            UninstallTemplateContainer loInterchanger = new UninstallTemplateContainer();
            RunLocked(loInterchanger.GetLockChain(moSessionID, CurrentWinUser, JobLockDuration, poTemplateID),
                      () => loInterchanger.SendRequest(moSessionID, poTemplateID));
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Saves the template's container as psFQFilename.
        /// </summary>
        public void DownloadTemplateContainer(Guid poTemplateID, string psFQFilename)
        {
            Logging.TraceEnterMethods(this);
            DownloadTemplateContainer loInterchanger = new DownloadTemplateContainer();
            RunLocked(loInterchanger.GetLockChain(moSessionID, CurrentWinUser, JobLockDuration, poTemplateID),
                      () => loInterchanger.SendRequest(moSessionID, poTemplateID, psFQFilename));
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// The names of the Word/Office templates the service keeps (of the extension psExtension,
        /// e.g. "dotx"; "" for all).
        /// </summary>
        public List<string> GetOfficeTemplateFilenames(string psExtension)
        {
            Logging.TraceEnterMethods(this);
            List<string> loNames = new GetOfficeTemplateFilenames().SendRequest(psExtension)
                .Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries).ToList();
            Logging.TraceLeaveMethods(this);
            return loNames;
        }

        public bool OfficeTemplateExists(string psFilename) => new OfficeTemplateExists().SendRequest(psFilename);

        /// <summary>
        /// Hands an Office template file to the service (under its file name).
        /// </summary>
        public void UploadOfficeTemplate(string psFQFilename) => new UploadOfficeTemplate().SendRequest(psFQFilename);

        /// <summary>
        /// Saves the service's Office template of psFQFilename's file name as psFQFilename.
        /// </summary>
        public void DownloadOfficeTemplate(string psFQFilename) => new DownloadOfficeTemplate().SendRequest(psFQFilename);

        public void DeleteOfficeTemplate(string psFilename) => new DeleteOfficeTemplate().SendRequest(psFilename);

        #endregion

        #region Time entries

        /// <summary>
        /// The time entries of an assessment (deleted ones included: they carry DeletedFlag).
        /// </summary>
        public List<TimeEntriesRecord> TimeEntriesRead(Guid poAssessmentID)
        {
            Logging.TraceEnterMethods(this);
            List<TimeEntriesRecord> loRecords = AsList(new TimeEntriesRead().SendRequest(poAssessmentID));
            Logging.TraceLeaveMethods(this);
            return loRecords;
        }

        /// <summary>
        /// Stores time entries: the ones already stored are updated (also when marked deleted or
        /// charged), the others created.
        /// </summary>
        public void TimeEntriesWrite(List<TimeEntriesRecord> poRecords)
        {
            Logging.TraceEnterMethods(this);
            auditDAO.Queries.Query loQuery = new auditDAO.Queries.Query();
            foreach (TimeEntriesRecord loRecord in poRecords)
            {
                loQuery.OrConditions.Add(new auditDAO.Queries.WhereCondition("id", auditDAO.Queries.ConditionOperators.Equal, loRecord.ID));
            }
            HashSet<Guid> loStored = new HashSet<Guid>(AsList(new DAOReadTimeEntries().SendRequest(loQuery)).Select(t => t.ID));

            List<TimeEntriesRecord> loUpdates = poRecords.Where(t => loStored.Contains(t.ID)).ToList();
            List<TimeEntriesRecord> loCreates = poRecords.Where(t => !loStored.Contains(t.ID)).ToList();
            if (loUpdates.Count > 0) new DAOUpdateTimeEntries().SendRequest(loUpdates);
            if (loCreates.Count > 0) new DAOCreateTimeEntries().SendRequest(loCreates);
            Logging.TraceLeaveMethods(this);
        }

        #endregion

        #region Appointment series

        /// <summary>
        /// Removes the exceptions (changed or deleted occurrences, stored with their series in
        /// RecurrenceBaseID) of the appointment series poSeriesID; the series itself stays.
        /// </summary>
        public void RemoveAppointmentSeries(Guid poSeriesID)
        {
            Logging.TraceEnterMethods(this);
            List<AppointmentsRecord> loExceptions = AsList(new DAOReadAppointments().SendRequest(Where("id_serie", poSeriesID)))
                .Where(a => a.ID != poSeriesID).ToList();
            if (loExceptions.Count > 0)
            {
                DAODeleteAppointmentRecords(loExceptions);
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Deletes the appointment series poSeriesID with its exceptions. With pbCreateNewBase the
        /// series stays: its base appointment is written anew (by the current user), and the
        /// exceptions stored with it, such as a deleted occurrence, keep excluding their dates.
        /// </summary>
        public void DeleteAppointmentSeries(Guid poSeriesID, bool pbCreateNewBase)
        {
            Logging.TraceEnterMethods(this);
            if (pbCreateNewBase)
            {
                AppointmentsRecord loBase = DAOReadAppointment(poSeriesID);
                if (loBase != null)
                {
                    loBase.ModifiedBy = CurrentWinUser;
                    DAOUpdateAppointments(new List<AppointmentsRecord> { loBase });
                }
            }
            else
            {
                RemoveAppointmentSeries(poSeriesID);
                DAODeleteAppointmentRecords(new List<AppointmentsRecord> { new AppointmentsRecord { ID = poSeriesID } });
            }
            Logging.TraceLeaveMethods(this);
        }

        #endregion
    }
}
