using System;
using System.Collections.Generic;
using System.Linq;
using auditDAO.Queries;
using auditDAO.Records;
using RenviVik;
using ServiceInterchanger.Interchangers.Net.Simple.Gets;
using ServiceInterchanger.Interchangers.Net.Simple.Posts;

namespace AMEngine
{
    /// <summary>
    /// Reads and writes of the records, each through the service's DAO interchanger of its
    /// record type. Reads by a key give the records that match it (an empty list for none);
    /// reads of one record give null when there is none.
    /// </summary>
    public partial class Engine
    {
        #region Query helpers

        /// <summary>
        /// A query whose one condition chain ANDs "column = value" for each pair given
        /// (column, value, column, value, ...).
        /// </summary>
        private static Query Where(params object[] paColumnsAndValues)
        {
            Query loQuery = new Query();
            WhereCondition loLast = null;
            for (int i = 0; i < paColumnsAndValues.Length; i += 2)
            {
                WhereCondition loCondition = new WhereCondition((string)paColumnsAndValues[i], ConditionOperators.Equal, paColumnsAndValues[i + 1]);
                if (loLast == null) loQuery.OrConditions.Add(loCondition);
                else loLast.And(loCondition);
                loLast = loCondition;
            }
            return loQuery;
        }

        private static List<T> AsList<T>(IEnumerable<T> poRecords)
        {
            return poRecords == null ? new List<T>() : poRecords.ToList();
        }

        #endregion

        #region Reads: all records of a type

        public List<UsersRecord> DAOReadAllUsers() => AsList(new DAOReadAllUsers().SendRequest());

        /// <summary>
        /// The users whose account is active.
        /// </summary>
        public List<UsersRecord> DAOReadActiveUsers() => AsList(new DAOReadUsers().SendRequest(Where("active", true)));

        public List<UsergroupsRecord> DAOReadAllUsergroups() => AsList(new DAOReadAllUsergroups().SendRequest());

        public List<SubjectsRecord> DAOReadAllSubjects() => AsList(new DAOReadAllSubjects().SendRequest());

        public List<TemplatesRecord> DAOReadAllTemplates() => AsList(new DAOReadAllTemplates().SendRequest());

        /// <summary>
        /// The vendor template licences; null when the service sent no list.
        /// </summary>
        public List<VendortemplatesRecord> DAOReadAllVendorTemplates() => new DAOReadAllVendortemplates().SendRequest();

        public List<DatasetsRecord> DAOReadAllDatasets() => AsList(new DAOReadAllDatasets().SendRequest());

        public List<ArchivesRecord> DAOReadAllArchives() => AsList(new DAOReadAllArchives().SendRequest());

        public List<AssessmentsRecord> DAOReadAllAssessments() => AsList(new DAOReadAllAssessments().SendRequest());

        public List<AppointmentsRecord> DAOReadAllAppointments() => AsList(new DAOReadAllAppointments().SendRequest());

        public List<AppointmentLabelsRecord> DAOReadAllAppointmentLabels() => AsList(new DAOReadAllAppointmentLabels().SendRequest());

        public List<AbsenceReasonsRecord> DAOReadAllAbsenceReasons() => AsList(new DAOReadAllAbsenceReasons().SendRequest());

        #endregion

        #region Reads: one record

        public AssessmentsRecord DAOReadAssessmentById(Guid poID) => AsList(new DAOReadAssessments().SendRequest(Where("id", poID))).FirstOrDefault();

        public UsersRecord DAOReadUser(Guid poID) => AsList(new DAOReadUsers().SendRequest(Where("id", poID))).FirstOrDefault();

        /// <summary>
        /// The user with this Windows login (case is ignored).
        /// </summary>
        public UsersRecord DAOReadUser(string psWinLogin) => AsList(new DAOReadUsers().SendRequest(Where("winlogin", psWinLogin))).FirstOrDefault();

        /// <summary>
        /// The user with exactly this name.
        /// </summary>
        public UsersRecord DAOReadUserByName(string psName) => AsList(new DAOReadUsers().SendRequest(Where("name", psName))).FirstOrDefault();

        /// <summary>
        /// The user with this name, whatever its case.
        /// </summary>
        public UsersRecord DAOReadUserByRealName(string psName) =>
            DAOReadAllUsers().FirstOrDefault(u => string.Equals(u.Name, psName, StringComparison.CurrentCultureIgnoreCase));

        public UsergroupsRecord DAOReadUsergroup(Guid poID) => AsList(new DAOReadUsergroups().SendRequest(Where("id", poID))).FirstOrDefault();

        public UsergroupsRecord DAOReadUsergroup(string psName) => AsList(new DAOReadUsergroups().SendRequest(Where("name", psName))).FirstOrDefault();

        /// <summary>
        /// pbByID: the subject with this ID; else the first subject whose group is poID.
        /// </summary>
        public SubjectsRecord DAOReadSubject(Guid poID, bool pbByID = true) =>
            AsList(new DAOReadSubjects().SendRequest(Where(pbByID ? "id" : "parent", poID))).FirstOrDefault();

        /// <summary>
        /// The subject (not group) with this name.
        /// </summary>
        public SubjectsRecord DAOReadSubject(string psName) =>
            AsList(new DAOReadSubjects().SendRequest(Where("name", psName, "istgruppe", false))).FirstOrDefault();

        /// <summary>
        /// The subject group with this name in the group poParentID (Guid.Empty: at the root).
        /// </summary>
        public SubjectsRecord DAOReadSubjectsGroup(string psName, Guid poParentID) =>
            AsList(new DAOReadSubjects().SendRequest(Where("name", psName, "parent", poParentID, "istgruppe", true))).FirstOrDefault();

        /// <summary>
        /// pbByID: the dataset (or group) with this ID; else the first one in the group poID.
        /// </summary>
        public DatasetsRecord DAOReadDataset(Guid poID, bool pbByID = true) =>
            AsList(new DAOReadDatasets().SendRequest(Where(pbByID ? "id" : "parent", poID))).FirstOrDefault();

        /// <summary>
        /// The dataset with this name in the group poParentID whose kind is given by the file
        /// extension of its kind (and, for value sets, whether it holds repetition answers only).
        /// </summary>
        public DatasetsRecord DAOReadDataset(string psName, Guid poParentID, string psFileExtension, bool pbRepetitionAnswersOnly) =>
            AsList(new DAOReadDatasets().SendRequest(Where("name", psName, "parent", poParentID, "istgruppe", false,
                                                            "typ", GetDatasetType(psFileExtension, pbRepetitionAnswersOnly)))).FirstOrDefault();

        /// <summary>
        /// pbByID: the archive (or group) with this ID; else the first one in the group poID.
        /// </summary>
        public ArchivesRecord DAOReadArchive(Guid poID, bool pbByID = true) =>
            AsList(new DAOReadArchives().SendRequest(Where(pbByID ? "id" : "parent", poID))).FirstOrDefault();

        /// <summary>
        /// The template with this identity, bindings and version. The identity and the bindings
        /// are stored encrypted, so they are compared here, on the records as read.
        /// </summary>
        public TemplatesRecord DAOReadTemplate(string psIdentity, string psBindingTemplate, string psBindingVendor, double pdVersion) =>
            DAOReadAllTemplates().FirstOrDefault(t => (t.Identity ?? "") == (psIdentity ?? "")
                                                   && (t.BindingTemplate ?? "") == (psBindingTemplate ?? "")
                                                   && (t.BindingVendor ?? "") == (psBindingVendor ?? "")
                                                   && t.Version == pdVersion);

        public AppointmentsRecord DAOReadAppointment(Guid poID) => AsList(new DAOReadAppointments().SendRequest(Where("id", poID))).FirstOrDefault();

        public AssessmentUserRecord DAOReadAssessmentUser(Guid poUserID, Guid poAssessmentID) =>
            AsList(new DAOReadAssessmentUsers().SendRequest(Where("id_pruefung", poAssessmentID, "id_benutzer", poUserID))).FirstOrDefault();

        public VendortemplatesRecord DAOReadVendortemplate(Guid poID) => AsList(new DAOReadVendortemplates().SendRequest(Where("id", poID))).FirstOrDefault();

        public DatabaseInfoRecord DAOReadDatabaseInfo() => AsList(new DAOReadDatabaseInfo().SendRequest()).FirstOrDefault();

        #endregion

        #region Reads: records by a key

        public List<AssessmentsRecord> DAOReadAssessments(Query poQuery) => AsList(new DAOReadAssessments().SendRequest(poQuery));

        /// <summary>
        /// The users of an assessment.
        /// </summary>
        public List<AssessmentUserRecord> DAOReadAssessmentUsers(Guid poAssessmentID) => AsList(new DAOReadAssessmentUsers().SendRequest(Where("id_pruefung", poAssessmentID)));

        public List<UsergroupUserRecord> DAOReadUsergroupUsers(Guid poUsergroupID) => AsList(new DAOReadUsergroupUsers().SendRequest(Where("id_benutzergruppe", poUsergroupID)));

        public List<AssessmentUsergroupRecord> DAOReadUsergroupAssessments(Guid poUsergroupID) => AsList(new DAOReadUsergroupAssessments().SendRequest(Where("id_benutzergruppe", poUsergroupID)));

        public List<UsergroupUserRecord> DAOReadUserUserGroups(Guid poUserID) => AsList(new DAOReadUserUserGroups().SendRequest(Where("id_benutzer", poUserID)));

        /// <summary>
        /// The assessments a user is assigned to.
        /// </summary>
        public List<AssessmentUserRecord> DAOReadUserAssignedAssessments(Guid poUserID) => AsList(new DAOReadUserAssessments().SendRequest(Where("id_benutzer", poUserID)));

        public List<VendortemplateUserRecord> DAOReadUserVendortemplates(Guid poUserID) => AsList(new DAOReadUserVendortemplates().SendRequest(Where("id_benutzer", poUserID)));

        public List<VendortemplateUserRecord> DAOReadVendortemplateUsers(Guid poVendortemplateID) => AsList(new DAOReadVendortemplateUsers().SendRequest(Where("id_herstellervorlage", poVendortemplateID)));

        /// <summary>
        /// The archives and archive groups of the group poParentID.
        /// </summary>
        public List<ArchivesRecord> DAOReadArchiveNodeChilds(Guid poParentID) => AsList(new DAOReadArchives().SendRequest(Where("parent", poParentID)));

        /// <summary>
        /// The time entries of a user (by Windows login).
        /// </summary>
        public List<TimeEntriesRecord> DAOReadTimeEntries(string psWinLogin) => AsList(new DAOReadTimeEntries().SendRequest(Where("winlogin", psWinLogin)));

        /// <summary>
        /// The time entries of an assessment.
        /// </summary>
        public List<TimeEntriesRecord> DAOReadTimeEntries(Guid poAssessmentID) => AsList(new DAOReadTimeEntries().SendRequest(Where("id_aufgabe", poAssessmentID)));

        /// <summary>
        /// A user's absences in a year.
        /// </summary>
        public List<UserAbsencesRecord> DAOReadUserAbsences(Guid poUserID, int piYear) => AsList(new DAOReadUserAbsences().SendRequest(Where("id_benutzer", poUserID, "jahr", piYear)));

        /// <summary>
        /// All users' absences from pdFrom to pdTo (days, both included).
        /// </summary>
        public List<UserAbsencesRecord> DAOReadUserAbsences(DateTime pdFrom, DateTime pdTo)
        {
            // The service compares only for equality: the years of the period are read, the days
            // picked here.
            Query loQuery = new Query();
            for (int liYear = pdFrom.Year; liYear <= pdTo.Year; liYear++)
            {
                loQuery.OrConditions.Add(new WhereCondition("jahr", ConditionOperators.Equal, liYear));
            }
            return AsList(new DAOReadUserAbsences().SendRequest(loQuery))
                .Where(a => a.AbsenceDate.Date >= pdFrom.Date && a.AbsenceDate.Date <= pdTo.Date).ToList();
        }

        /// <summary>
        /// The external references of an assessment.
        /// </summary>
        public List<ExternalReferencesRecord> DAOReadExternalReferences(Guid poAssessmentID) => AsList(new DAOReadExternalReferences().SendRequest(Where("id_aufgabe", poAssessmentID)));

        #endregion

        #region Writes

        public void DAOCreateAbsenceReasons(List<AbsenceReasonsRecord> poRecords) => new DAOCreateAbsenceReasons().SendRequest(poRecords);

        public void DAOUpdateAbsenceReasons(List<AbsenceReasonsRecord> poRecords) => new DAOUpdateAbsenceReasons().SendRequest(poRecords);

        public void DAODeleteAbsenceReasons(List<AbsenceReasonsRecord> poRecords) => new DAODeleteAbsenceReasons().SendRequest(poRecords);

        public void DAOCreateAppointments(List<AppointmentsRecord> poRecords) => new DAOCreateAppointments().SendRequest(poRecords);

        public void DAOCreateUserAbsences(List<UserAbsencesRecord> poRecords) => new DAOCreateUserAbsences().SendRequest(poRecords);

        /// <summary>
        /// A new subject or (pbIsGroup) subject group in the group poGroupID.
        /// </summary>
        public void DAOCreateSubject(string psName, string psDescription, Guid poGroupID, bool pbIsGroup)
        {
            Logging.TraceEnterMethods(this);
            new DAOCreateSubjects().SendRequest(new List<SubjectsRecord>
            {
                new SubjectsRecord { ID = Guid.NewGuid(), Name = psName, Description = psDescription, Parent = poGroupID, IsGroup = pbIsGroup }
            });
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// The members poRecords (their idUser) of the user group poUsergroupID.
        /// </summary>
        public void DAOCreateUsergroupUsers(Guid poUsergroupID, List<UsergroupUserRecord> poRecords)
        {
            foreach (UsergroupUserRecord loRecord in poRecords)
            {
                loRecord.idUsergroup = poUsergroupID;
                if (loRecord.ID == Guid.Empty) loRecord.ID = Guid.NewGuid();
            }
            new DAOCreateUsergroupUsers().SendRequest(poRecords);
        }

        public void DAOUpdateAppointments(List<AppointmentsRecord> poRecords) => new DAOUpdateAppointments().SendRequest(poRecords);

        public void DAOUpdateArchives(List<ArchivesRecord> poRecords) => new DAOUpdateArchives().SendRequest(poRecords);

        /// <summary>
        /// Writes the assessments; with pbLockAssessments under the locks (record and container)
        /// the service asks for.
        /// </summary>
        public void DAOUpdateAssessments(List<AssessmentsRecord> poRecords, bool pbLockAssessments = false)
        {
            Logging.TraceEnterMethods(this);
            DAOUpdateAssessments loInterchanger = new DAOUpdateAssessments();
            if (pbLockAssessments)
            {
                ServiceInterchanger.ICLockChain loLockChain = new ServiceInterchanger.ICLockChain(moSessionID);
                foreach (AssessmentsRecord loRecord in poRecords)
                {
                    loLockChain.Locks.AddRange(loInterchanger.GetLockChain(moSessionID, CurrentWinUser, JobLockDuration, loRecord.ID).Locks);
                }
                RunLocked(loLockChain, () => loInterchanger.SendRequest(poRecords));
            }
            else
            {
                loInterchanger.SendRequest(poRecords);
            }
            Logging.TraceLeaveMethods(this);
        }

        public void DAOUpdateAssessmentUsers(List<AssessmentUserRecord> poRecords) => new DAOUpdateAssessmentUsers().SendRequest(poRecords);

        public void DAOUpdateDatasets(List<DatasetsRecord> poRecords) => new DAOUpdateDatasets().SendRequest(poRecords);

        public void DAOUpdateSubjects(List<SubjectsRecord> poRecords) => new DAOUpdateSubjects().SendRequest(poRecords);

        public void DAOUpdateUsergroups(List<UsergroupsRecord> poRecords) => new DAOUpdateUsergroups().SendRequest(poRecords);

        public void DAOUpdateUser(UsersRecord poRecord) => new DAOUpdateUsers().SendRequest(new List<UsersRecord> { poRecord });

        /// <summary>
        /// Writes the database's state (the licence columns are the service's).
        /// </summary>
        public void DAOUpdateDatabaseinfo(DatabaseInfoRecord poRecord) => new DAOUpdateDatabaseinfos().SendRequest(new List<DatabaseInfoRecord> { poRecord });

        /// <summary>
        /// Sets the columns of poColumnValues on the absences of the user poUser that exceed them:
        /// used when the user's daily working hours drop, so that no absence counts more hours
        /// than a working day has.
        /// </summary>
        public void DAOUpdateUserAbsencesByQuery(Record poUser, List<KeyValuePair<string, object>> poColumnValues)
        {
            Logging.TraceEnterMethods(this);
            // A new number of hours ("stunden") is set only where an absence counts more.
            object loHours = poColumnValues.FirstOrDefault(p => p.Key == "stunden").Value;
            Query loQuery = new Query();
            foreach (UserAbsencesRecord loAbsence in AsList(new DAOReadUserAbsences().SendRequest(Where("id_benutzer", poUser.ID))))
            {
                if (loHours == null || loAbsence.Hours > System.Convert.ToDouble(loHours))
                {
                    loQuery.OrConditions.Add(new WhereCondition("id", ConditionOperators.Equal, loAbsence.ID));
                }
            }
            if (loQuery.OrConditions.Count > 0)
            {
                loQuery.ColumnNameValuePairs.AddRange(poColumnValues.Select(p => new ColumnNameValuePair(p.Key, p.Value)));
                new DAOUpdateUserAbsencesByQuery().SendRequest(loQuery);
            }
            Logging.TraceLeaveMethods(this);
        }

        public void DAODeleteAppointmentRecords(List<AppointmentsRecord> poRecords) => new DAODeleteAppointments().SendRequest(poRecords);

        public void DAODeleteArchives(List<ArchivesRecord> poRecords) => new DAODeleteArchives().SendRequest(poRecords);

        public void DAODeleteDatasetRecords(List<DatasetsRecord> poRecords) => new DAODeleteDatasets().SendRequest(poRecords);

        public void DAODeleteInactiveUsers(List<UsersRecord> poRecords) => new DAODeleteInactiveUsers().SendRequest(poRecords);

        public void DAODeleteSubjects(List<SubjectsRecord> poRecords) => new DAODeleteSubjects().SendRequest(poRecords);

        public void DAODeleteUsergroupUsers(List<UsergroupUserRecord> poRecords) => new DAODeleteUsergroupUsers().SendRequest(poRecords);

        public void DAODeleteUsergroups(List<UsergroupsRecord> poRecords) => new DAODeleteUsergroups().SendRequest(poRecords);

        public void DAODeleteUserAbsencesByRecords(List<UserAbsencesRecord> poRecords) => new DAODeleteUserAbsencesByRecords().SendRequest(poRecords);

        /// <summary>
        /// Deletes all users' absences of a year.
        /// </summary>
        public void DAODeleteUserAbsencesByQuery(int piYear) => new DAODeleteUserAbsencesByQuery().SendRequest(Where("jahr", piYear));

        #endregion
    }
}
