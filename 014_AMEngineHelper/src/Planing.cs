/*
 * Plans assessment workload over German working days. Rebuild turns an assessment record, its user
 * links and its absence records into per-user daily availability. It does the same for each
 * non-completed candidate assessment whose dates overlap it and that shares an active user.
 * GetCumulativeDailyUserValues then sums availability for chosen users and groups and spreads
 * predicted effort over the days in proportion, so Rebuild must run first. Working days come from
 * GetWorkingDaysInPeriod, which drops weekends and dates that GetGermanHolidayName names. Further
 * static helpers convert hue-based values to colours, count carriage returns in a file, look up
 * file associations in the registry and move keyboard focus.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using auditDAO.Records;
using RenviVik;
using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace AMEngine.Helper
{
    /// <summary>
    /// manages assessments
    /// </summary>
    public class Planning
    {
        /// <summary>
        /// Holds one assessment as CurrentAssessment plus the overlapping ones found for it.
        /// Rebuild replaces both with new objects on each call, so results of an earlier call are
        /// discarded.
        /// </summary>
        public class AssessmentPlan
        {
            /// <summary>
            /// State code passed to every working-day count in Rebuild. NONE means only nationwide
            /// holidays and weekends are excluded, so set it before calling Rebuild or the counts
            /// use the default.
            /// </summary>
            private eBL _eVacationCode = eBL.NONE;
            public eBL eVacationCode
            {
                get { return this._eVacationCode; }
                set { this._eVacationCode = value; }
            }

            private AssessmentCalculator _CurrentAssessment;
            public AssessmentCalculator CurrentAssessment
            {
                get { return this._CurrentAssessment; }
                set { this._CurrentAssessment = value; }
            }

            private List<AssessmentCalculator> _OverlappingAssessments;
            public List<AssessmentCalculator> OverlappingAssessments
            {
                get { return this._OverlappingAssessments; }
                set { this._OverlappingAssessments = value; }
            }

            private readonly static NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
            /// <summary>
            /// Builds the current calculator, then its users, then its absences, then the
            /// overlapping calculators with their users and absences; each step reads what the
            /// previous one filled. Every active user record must have its idUser as a key in
            /// pDictUsers, or the indexer throws KeyNotFoundException; a null entry only skips that
            /// user. As a side effect, poAR.Workdays is overwritten with the computed count.
            /// Absences and assessment users are read through poAMEngine, once for the current
            /// assessment and again for each overlapping one.
            /// </summary>
            public void Rebuild(AssessmentsRecord poAR, List<AssessmentUserRecord> poAURL, Dictionary<Guid, UsersRecord> pDictUsers, Engine poAMEngine, List<AssessmentsRecord> poPossibleOverlappingARL)
            {
                Logging.TraceEnterMethods(this);
                moLogger.Debug("Rebuild: Start CurrentAssessment");
                this.CurrentAssessment = new AssessmentCalculator
                {
                    AssessmentId = poAR.ID,
                    Name = poAR.Name,
                    StartDate = poAR.StartDate,
                    EndDate = poAR.EndDate,
                    PredictedEffort = poAR.PredictedEffort
                };

                // WorkingDaysCount not yet available --> calculation is necessary
                List<DateTime> loDateList = this.CurrentAssessment.WorkingDays;
                // loDateList is the calculator's own empty WorkingDays list, so
                // GetWorkingDaysInPeriod appends straight into it. Passing .Date keeps a time of
                // day on the record from shifting the range. Example: Monday 28 April to Friday 2
                // May 2025 gives 4, because 1 May is a holiday.
                this.CurrentAssessment.WorkingDaysCount = GetWorkingDaysInPeriod(poAR.StartDate.Date, poAR.EndDate.Date, ref loDateList, this._eVacationCode);
                this.CurrentAssessment.WorkingDays = loDateList;
                poAR.Workdays = this.CurrentAssessment.WorkingDaysCount;

                // AssessmentUsers
                this.CurrentAssessment.Users = new List<AssessmentUser>();
                // Inactive links are ignored entirely. Each active one becomes an AssessmentUser
                // whose availability starts at DailyWorkingHours on every working day. A user with
                // 8 hours over 5 working days therefore starts with TotalAvailability 40 before
                // absences are subtracted.
                foreach (AssessmentUserRecord loOAUR in poAURL)
                {
                    if (loOAUR.UserIsActive == true)
                    {
                        UsersRecord loUR = pDictUsers[loOAUR.idUser];
                        if (loUR != null)
                        {
                            this.CurrentAssessment.Users.Add(new AssessmentUser
                            {
                                UserID = loUR.ID,
                                Name = loUR.Name,
                                DailyWorkingHours = loUR.DailyWorkingHours,
                                PredictedEffort = loOAUR.PredictedEffort
                            });
                            foreach (DateTime loDate in this.CurrentAssessment.WorkingDays)
                            {
                                // The user just added is the last element, so this picks it up for
                                // each date; the lookup sits inside the loop but returns the same
                                // object every time.
                                AssessmentUser loAssessmentUser = this.CurrentAssessment.Users[this.CurrentAssessment.Users.Count - 1]; // kombiniere AssessmentUserRecord mit UserRecord
                                // Dictionary.Add would throw on a repeated date, which cannot
                                // happen here because WorkingDays holds each calendar day once.
                                loAssessmentUser.DailyAvailability.Add(loDate, loAssessmentUser.DailyWorkingHours);
                                loAssessmentUser.TotalAvailability += loAssessmentUser.DailyWorkingHours;

                                // Seeds every working day with 0, so DailyPredictedEffort has a
                                // key for each date before GetCumulativeDailyUserValues writes
                                // real values.
                                if (!loAssessmentUser.DailyPredictedEffort.ContainsKey(loDate))
                                {
                                    loAssessmentUser.DailyPredictedEffort.Add(loDate, 0);
                                }
                            }
                        }
                    }
                }

                // UserAbsences
                List<UserAbsencesRecord> loUserAbsences = poAMEngine.DAOReadUserAbsences(poAR.StartDate, poAR.EndDate);
                // Absences are indexed by date, then by user ID. Two records for the same user on
                // the same date make the inner Add throw ArgumentException. Records of users not
                // on this assessment are stored but never read.
                foreach (UserAbsencesRecord loOUAR in loUserAbsences)
                {
                    if (!this.CurrentAssessment.DailyUserAbsences.ContainsKey(loOUAR.AbsenceDate))
                    {
                        this.CurrentAssessment.DailyUserAbsences.Add(loOUAR.AbsenceDate, new Dictionary<Guid, double>());
                    }
                    this.CurrentAssessment.DailyUserAbsences[loOUAR.AbsenceDate].Add(loOUAR.UserID, loOUAR.Hours);
                }

                // calculate the availability of user during the time of this assessments
                foreach (DateTime loD in this.CurrentAssessment.WorkingDays)
                {
                    foreach (AssessmentUser loAssessmentUser in this.CurrentAssessment.Users)
                    {
                        // The lookup needs exact DateTime equality, so an absence counts only when
                        // its AbsenceDate equals the working day at midnight, as produced from the
                        // .Date values above.
                        if (this.CurrentAssessment.DailyUserAbsences.ContainsKey(loD) && this.CurrentAssessment.DailyUserAbsences[loD].ContainsKey(loAssessmentUser.UserID))
                        {
                            double ldCurrentUserAbsenceHours = this.CurrentAssessment.DailyUserAbsences[loD][loAssessmentUser.UserID];
                            // Absence is capped at the user's daily hours, so a day's availability
                            // bottoms out at zero. Example: DailyWorkingHours 8 with 10 absence
                            // hours subtracts 8, leaving DailyAvailability 0 and adding 8 to
                            // TotalAbsence.
                            ldCurrentUserAbsenceHours = Convert.ToDouble(ldCurrentUserAbsenceHours > loAssessmentUser.DailyWorkingHours ? loAssessmentUser.DailyWorkingHours : ldCurrentUserAbsenceHours);
                            loAssessmentUser.DailyAvailability[loD] -= ldCurrentUserAbsenceHours;
                            loAssessmentUser.TotalAvailability -= ldCurrentUserAbsenceHours;
                            loAssessmentUser.TotalAbsence += ldCurrentUserAbsenceHours;
                        }
                    }
                }

                // OverlappedAssesments
                moLogger.Debug("Rebuild: Start OverlappingAssessments");
                // Rebuilt from scratch on each call; completed assessments are skipped before any
                // date test.
                this.OverlappingAssessments = new List<AssessmentCalculator>();
                foreach (AssessmentsRecord loOAR in poPossibleOverlappingARL)
                {
                    if (loOAR.State != AssessmentsRecord.AssessmentState.Completed) // don't count finsihed
                    {
                        bool lbOverlap = false;
                        DateTime ldOverlapStartDate;
                        DateTime ldOverlapEndDate;
                        // Splits on which assessment starts first. The later start becomes the
                        // overlap start and the earlier end the overlap end. The two overlap only
                        // if the first-starting one ends on or after the other starts. Example:
                        // current 1–10 March and other 5–20 March overlap on 5–10 March, while
                        // other 11–20 March gives no overlap.
                        if (this.CurrentAssessment.StartDate.Date < loOAR.StartDate.Date)
                        {
                            lbOverlap = (this.CurrentAssessment.EndDate.Date >= loOAR.StartDate.Date);
                            ldOverlapStartDate = loOAR.StartDate.Date;
                            // Compares full DateTime values, so the chosen end may carry a time of
                            // day; the inclusive <= loop in GetWorkingDaysInPeriod still counts
                            // that last calendar day.
                            ldOverlapEndDate = Convert.ToDateTime(this.CurrentAssessment.EndDate <= loOAR.EndDate ? this.CurrentAssessment.EndDate : loOAR.EndDate);
                        }
                        else
                        {
                            lbOverlap = (loOAR.EndDate.Date >= this.CurrentAssessment.StartDate.Date);
                            ldOverlapStartDate = this.CurrentAssessment.StartDate.Date;
                            ldOverlapEndDate = Convert.ToDateTime(loOAR.EndDate.Date <= this.CurrentAssessment.EndDate.Date ? loOAR.EndDate.Date : this.CurrentAssessment.EndDate.Date);
                        }
                        if (lbOverlap) // overlaps at least one day
                        {
                            AssessmentCalculator loOA = new AssessmentCalculator
                            {
                                AssessmentId = loOAR.ID,
                                Name = loOAR.Name,
                                StartDate = loOAR.StartDate,
                                EndDate = loOAR.EndDate,
                                PredictedEffort = loOAR.PredictedEffort,
                                OverlapStartDate = ldOverlapStartDate,
                                OverlapEndDate = ldOverlapEndDate
                            };
                            // WorkingDaysCount not yet available --> calculation is necessary
                            loDateList = loOA.WorkingDays;
                            // The WorkingDays of an overlapping assessment cover its whole range,
                            // not just the overlap, so its users' totals and effort rates rest on
                            // its full duration.
                            loOA.WorkingDaysCount = GetWorkingDaysInPeriod(loOA.StartDate.Date, loOA.EndDate.Date, ref loDateList, this._eVacationCode);
                            loOA.WorkingDays = loDateList;
                            // OverlapWorkingDays is a field, so it can be passed by ref directly,
                            // while the WorkingDays property needs the loDateList round trip
                            // above. The overlap lies inside this assessment's own range and uses
                            // the same state code, so every overlap date is also in WorkingDays.
                            loOA.OverlapWorkingDaysCount = GetWorkingDaysInPeriod(ldOverlapStartDate, ldOverlapEndDate, ref loOA.OverlapWorkingDays, this._eVacationCode);

                            this.OverlappingAssessments.Add(loOA);
                        }
                    }
                }

                // UsersList of Overlapping Assessments
                foreach (AssessmentCalculator loOA in this.OverlappingAssessments.ToList())
                {
                    loOA.Users = new List<AssessmentUser>();
                    foreach (AssessmentUserRecord loOAUR in poAMEngine.DAOReadAssessmentUsers(loOA.AssessmentId))
                    {
                        // Takes only users who are active here and also present in the current
                        // assessment's Users, so an overlapping assessment carries only the people
                        // the two assessments share.
                        if (loOAUR.UserIsActive == true && this.CurrentAssessment.Users.Any(f => f.UserID == loOAUR.idUser) == true)
                        {
                            // Same precondition as for the current assessment: idUser must be a
                            // key in pDictUsers.
                            UsersRecord loUR = pDictUsers[loOAUR.idUser];
                            if (loUR != null)
                            {
                                loOA.Users.Add(new AssessmentUser
                                {
                                    UserID = loUR.ID,
                                    Name = loUR.Name,
                                    DailyWorkingHours = loUR.DailyWorkingHours,
                                    PredictedEffort = loOAUR.PredictedEffort
                                });
                                foreach (DateTime loDate in loOA.WorkingDays)
                                {
                                    AssessmentUser loAssessmentUser = loOA.Users[loOA.Users.Count - 1]; // kombiniere AssessmentUserRecord mit UserRecord
                                    loAssessmentUser.DailyAvailability.Add(loDate, loAssessmentUser.DailyWorkingHours);
                                    loAssessmentUser.TotalAvailability += loAssessmentUser.DailyWorkingHours;

                                    if (!loAssessmentUser.DailyPredictedEffort.ContainsKey(loDate))
                                    {
                                        loAssessmentUser.DailyPredictedEffort.Add(loDate, 0);
                                    }
                                }
                            }
                        }
                    }
                    // An overlapping assessment that shares no active user is dropped. Only the
                    // remaining ones get absences read and appear in the logged count.
                    if (loOA.Users.Count == 0)
                    {
                        this.OverlappingAssessments.Remove(loOA); // no users to calculate
                    }
                    else
                    {
                        // UserAbsences
                        List<UserAbsencesRecord> loOAUserAbsences = poAMEngine.DAOReadUserAbsences(loOA.StartDate, loOA.EndDate);
                        foreach (UserAbsencesRecord loOUAR in loOAUserAbsences)
                        {
                            if (!loOA.DailyUserAbsences.ContainsKey(loOUAR.AbsenceDate))
                            {
                                loOA.DailyUserAbsences.Add(loOUAR.AbsenceDate, new Dictionary<Guid, double>());
                            }
                            loOA.DailyUserAbsences[loOUAR.AbsenceDate].Add(loOUAR.UserID, loOUAR.Hours);
                        }

                        // calculate the availability of user during the time of this assessments
                        foreach (DateTime loD in loOA.WorkingDays)
                        {
                            foreach (AssessmentUser loAssessmentUser in loOA.Users)
                            {
                                if (loOA.DailyUserAbsences.ContainsKey(loD) && loOA.DailyUserAbsences[loD].ContainsKey(loAssessmentUser.UserID))
                                {
                                    double ldCurrentUserAbsenceHours = loOA.DailyUserAbsences[loD][loAssessmentUser.UserID];
                                    ldCurrentUserAbsenceHours = Convert.ToDouble(ldCurrentUserAbsenceHours > loAssessmentUser.DailyWorkingHours ? loAssessmentUser.DailyWorkingHours : ldCurrentUserAbsenceHours);
                                    loAssessmentUser.DailyAvailability[loD] -= ldCurrentUserAbsenceHours;
                                    loAssessmentUser.TotalAvailability -= ldCurrentUserAbsenceHours;
                                    loAssessmentUser.TotalAbsence += ldCurrentUserAbsenceHours;
                                }
                            }
                        }
                    }
                }

                moLogger.Debug("Rebuild: End OverlappingAssessments {0}", this.OverlappingAssessments.Count);
                Logging.TraceLeaveMethods(this);
            }

            /// <summary>
            /// Uses poOA when it is not null, otherwise poCA. Sums availability over the selected
            /// users and spreads their combined predicted effort over the days in proportion.
            /// Returns daily availability first and daily predicted effort second. Items in
            /// poUsersAndGroups that are neither UsergroupsRecord nor UsersRecord are ignored, and
            /// every group ID must be a key in pDictUsergroupUser. It also rewrites
            /// DailyPredictedEffort for every user of the chosen calculator on its overlap days.
            /// </summary>
            public List<Dictionary<DateTime, double>> GetCumulativeDailyUserValues(AssessmentCalculator poCA, List<object> poUsersAndGroups, Dictionary<Guid, List<Guid>> pDictUsergroupUser, AssessmentCalculator poOA)
            {
                Logging.TraceEnterMethods(this);
                Dictionary<DateTime, double> CDailyAvailability = new Dictionary<DateTime, double>(); // cumulative daily Availability
                Dictionary<DateTime, double> CDailyPredictedEffort = new Dictionary<DateTime, double>(); // cumulative predicted Effort
                double ldTotalAvailability = 0;
                double ldPredictedEffort = 0;

                AssessmentCalculator loAssessmentCalculator;
                if (poOA != null)
                {
                    loAssessmentCalculator = poOA;
                }
                else
                {
                    loAssessmentCalculator = poCA;
                }

                // Because groups are handled first, a user met in several groups, or also listed
                // directly, is summed once. IDs are recorded even when the user is not on the
                // calculator.
                List<Guid> loUsersUsed = new List<Guid>(); // stores the guid of the user, which is already counted !!
                foreach (object loUserOrGroup in poUsersAndGroups)
                {
                    UsergroupsRecord loUGR = loUserOrGroup as UsergroupsRecord;
                    if (loUGR != null)
                    {
                        foreach (Guid loUserID in pDictUsergroupUser[loUGR.ID]) // snapshot of the users in a group
                        {
                            if (loUsersUsed.Contains(loUserID) == false)
                            {
                                loUsersUsed.Add(loUserID);
                                // Group members missing from the calculator's Users, because they
                                // are inactive or not shared with the current assessment, add
                                // nothing.
                                AssessmentUser loAssessmentUser = loAssessmentCalculator.Users.Find(f => f.UserID == loUserID);
                                if (loAssessmentUser != null)
                                {
                                    ldPredictedEffort += loAssessmentUser.PredictedEffort;
                                    ldTotalAvailability += loAssessmentUser.TotalAvailability;
                                    foreach (DateTime loDayTime in loAssessmentCalculator.WorkingDays)
                                    {
                                        if (!CDailyAvailability.ContainsKey(loDayTime))
                                        {
                                            CDailyAvailability.Add(loDayTime, 0);
                                        }
                                        // The indexer needs the date in DailyAvailability, which
                                        // Rebuild fills for every WorkingDays date of each user.
                                        CDailyAvailability[loDayTime] += loAssessmentUser.DailyAvailability[loDayTime];
                                    }
                                }
                            }
                        }
                    }
                }

                // Runs after the group loop, so a user already counted through a group is skipped
                // here; this loop itself adds nothing to loUsersUsed.
                foreach (object loUserOrGroup in poUsersAndGroups) // user without group independence
                {
                    UsersRecord loUR = loUserOrGroup as UsersRecord;
                    if (loUR != null && loUsersUsed.Contains(loUR.ID) == false)
                    {
                        AssessmentUser loAssessmentUser = loAssessmentCalculator.Users.Find(f => f.UserID == loUR.ID);
                        if (loAssessmentUser != null)
                        {
                            ldPredictedEffort += loAssessmentUser.PredictedEffort;
                            ldTotalAvailability += loAssessmentUser.TotalAvailability;
                            foreach (DateTime loDayTime in loAssessmentCalculator.WorkingDays)
                            {
                                if (!CDailyAvailability.ContainsKey(loDayTime))
                                {
                                    CDailyAvailability.Add(loDayTime, 0);
                                }
                                CDailyAvailability[loDayTime] += loAssessmentUser.DailyAvailability[loDayTime];
                            }
                        }
                    }
                }

                // Effort rate of the selection as predicted hours per available hour. A 0/0 result
                // (NaN) and an x/0 result (Infinity) both become 0. Example: 20 predicted hours
                // over 80 available hours give 0.25.
                double ldPercentageEffort = ldPredictedEffort / ldTotalAvailability;
                ldPercentageEffort = Convert.ToDouble(double.IsNaN(ldPercentageEffort) ? 0 : (double.IsInfinity(ldPercentageEffort) ? 0 : ldPercentageEffort)); // to complex logical cases need to be handled here

                // Empty when no selected user was found on the calculator; the predicted-effort
                // dictionary then stays empty too.
                if (CDailyAvailability.Count > 0) // at least one working day in a assessment
                {
                    foreach (DateTime loDayTime in loAssessmentCalculator.WorkingDays) // CDailyAvailability has same amount of dates as CA.WorkingDays
                    {
                        // A negative day sum is clamped to 0 before scaling. Example: 16 available
                        // hours on a day at rate 0.25 give 4 predicted hours.
                        double ldCumulativePredictedEffortDayResource = CDailyAvailability[loDayTime];
                        if (ldCumulativePredictedEffortDayResource < 0)
                        {
                            ldCumulativePredictedEffortDayResource = 0;
                        }
                        CDailyPredictedEffort.Add(loDayTime, ldCumulativePredictedEffortDayResource * ldPercentageEffort);
                    }
                }

                // Goes over all users of the calculator, not only the selected ones, each at its
                // own rate of PredictedEffort over TotalAvailability. Only OverlapWorkingDays are
                // written. Rebuild never fills that list for CurrentAssessment, so when poOA is
                // null this loop changes nothing.
                foreach (AssessmentUser loAssessmentUser in loAssessmentCalculator.Users)
                {
                    if (loAssessmentUser.PredictedEffort > 0) // if there is Effort predicted
                    {
                        ldPercentageEffort = loAssessmentUser.PredictedEffort / loAssessmentUser.TotalAvailability;
                        ldPercentageEffort = Convert.ToDouble(double.IsNaN(ldPercentageEffort) ? 0 : (double.IsInfinity(ldPercentageEffort) ? 0 : ldPercentageEffort)); // complex logical cases need to be handled here
                        foreach (DateTime laDayTime in loAssessmentCalculator.OverlapWorkingDays)
                        {
                            loAssessmentUser.DailyPredictedEffort[laDayTime] = loAssessmentUser.DailyAvailability[laDayTime] * ldPercentageEffort;
                        }
                    }
                }

                Logging.TraceLeaveMethods(this);
                // Callers rely on position: index 0 is cumulative availability and index 1
                // cumulative predicted effort, both keyed by the calculator's working days.
                return new List<Dictionary<DateTime, double>>()
                {
                     CDailyAvailability, CDailyPredictedEffort
                };
            }
        }

        /// <summary>
        /// calculate the class for an Assessment
        /// </summary>
        public class AssessmentCalculator
        {
            private Guid _AssessmentId;
            public Guid AssessmentId
            {
                get { return this._AssessmentId; }
                set { this._AssessmentId = value; }
            }

            private string _Name;
            public string Name
            {
                get { return this._Name; }
                set { this._Name = value; }
            }

            private DateTime _StartDate;
            public DateTime StartDate
            {
                get { return this._StartDate; }
                set { this._StartDate = value; }
            }

            private DateTime _EndDate;
            public DateTime EndDate
            {
                get { return this._EndDate; }
                set { this._EndDate = value; }
            }

            /// <summary>
            /// Starts empty and is filled by GetWorkingDaysInPeriod during Rebuild; every per-user
            /// daily dictionary is keyed by these dates.
            /// </summary>
            private List<DateTime> _WorkingDays = new List<DateTime>();
            public List<DateTime> WorkingDays
            {
                get { return this._WorkingDays; }
                set { this._WorkingDays = value; }
            }

            private int _WorkingDaysCount;
            public int WorkingDaysCount
            {
                get { return this._WorkingDaysCount; }
                set { this._WorkingDaysCount = value; }
            }

            public int OverlapWorkingDaysCount; // not done with properties because, there is some logic done within.
            /// <summary>
            /// The span shared with the current assessment, set only on overlapping calculators; on
            /// CurrentAssessment both stay at their default value.
            /// </summary>
            public DateTime OverlapStartDate;
            public DateTime OverlapEndDate;
            /// <summary>
            /// Working days inside the overlap span; GetCumulativeDailyUserValues writes per-user
            /// predicted effort only for these dates.
            /// </summary>
            public List<DateTime> OverlapWorkingDays = new List<DateTime>();

            private double _PredictedEffort;
            public double PredictedEffort
            {
                get { return this._PredictedEffort; }
                set { this._PredictedEffort = value; }
            }

            /// <summary>
            /// Null until Rebuild assigns a new list.
            /// </summary>
            private List<AssessmentUser> _Users;
            public List<AssessmentUser> Users
            {
                get { return this._Users; }
                set { this._Users = value; }
            }

            /// <summary>
            /// Absent hours per date, then per user ID, read by Rebuild for this calculator's own
            /// date range.
            /// </summary>
            private Dictionary<DateTime, Dictionary<Guid, double>> _DailyUserAbsences = new Dictionary<DateTime, Dictionary<Guid, double>>();
            public Dictionary<DateTime, Dictionary<Guid, double>> DailyUserAbsences
            {
                get { return this._DailyUserAbsences; }
                set { this._DailyUserAbsences = value; }
            }
        }

        /// <summary>
        /// all objects of the assessment which are recalculated for PS and new AH
        /// </summary>
        public class AssessmentUser
        {
            public Guid UserID;
            internal string Name; // not used
            /// <summary>
            /// Hours the user can work per day. It sets the starting DailyAvailability and caps
            /// each day's absence hours.
            /// </summary>
            internal double DailyWorkingHours;
            public Dictionary<DateTime, double> DailyAvailability = new Dictionary<DateTime, double>(); // minus absences
            public double PredictedEffort;
            /// <summary>
            /// The user's predicted effort per working day, zero until GetCumulativeDailyUserValues
            /// writes the overlap days.
            /// </summary>
            public Dictionary<DateTime, double> DailyPredictedEffort = new Dictionary<DateTime, double>();
            /// <summary>
            /// Sum of absence hours subtracted from availability, each day already capped at
            /// DailyWorkingHours.
            /// </summary>
            internal double TotalAbsence;
            /// <summary>
            /// Sum of DailyAvailability over the working days, kept in step as hours are added and
            /// absences subtracted.
            /// </summary>
            public double TotalAvailability;
        }

        /// <summary>
        /// BL specific Holidays based on https://www.feiertagsrechner.de/
        /// </summary>
        public enum eBL
        {
            /// <summary>
            /// Each state has its own power of two, so values combine as bit flags. NONE is -1,
            /// with all bits set, and GetGermanHolidayName returns before any state test when given
            /// it.
            /// </summary>
            NONE = -1,
            /// <summary>Baden-Würtemberg</summary>
            BW = 1,
            /// <summary>Bayern</summary>
            BY = 2,
            /// <summary>Berlin</summary>
            BE = 4,
            /// <summary>Brandenburg</summary>
            BB = 8,
            /// <summary>Bremen</summary>
            HB = 16, // Bremen
            /// <summary>Hamburg</summary>
            HH = 32,
            /// <summary>Hessen</summary>
            HE = 64,
            /// <summary>Mecklenburg-Vorpommern</summary>
            MV = 128,
            /// <summary>Niedersachsen</summary>
            NI = 256,
            /// <summary>Nordrhein-Westfalen</summary>
            NW = 512,
            /// <summary>Rheinland-Pfalz</summary>
            RP = 1024,
            /// <summary>Saarland</summary>
            SL = 2048,
            /// <summary>Sachsen</summary>
            SN = 4096,
            /// <summary>Sachsen-Anhalt</summary>
            ST = 8192,
            /// <summary>Schleswig-Holstein</summary>
            SH = 16384,
            /// <summary>Thüringen</summary>
            TH = 32768
        }

        /// <summary>
        /// from https://de.wikipedia.org/wiki/Oster-Algorithmus
        /// </summary>
        public static DateTime Ostersonntag(int piYear = 0)
        {
            // Easter date formula for the Gregorian calendar; os ends up as a day counted from 1
            // March, so values above 31 fall in April. Example: 2024 gives og 25, sz 3, oe 6 and
            // os 31, hence Monat 3 and Tag 31, Easter on 31 March. A year outside 1 to 9999,
            // including the default 0, makes the DateTime constructor throw
            // ArgumentOutOfRangeException.
            int Jahr = piYear;
            int K = Jahr / 100;
            int l = 15 + (3 * K + 3) / 4 - (8 * K + 13) / 25;
            int M = 2 - (3 * K + 3) / 4;
            int a = Jahr % 19;
            int d = (19 * a + l) % 30;
            int r = (d + a / 11) / 29;
            int og = 21 + d - r;
            int sz = 7 - (Jahr + Jahr / 4 + M) % 7;
            int oe = 7 - (og - sz) % 7;
            int os = og + oe;
            int Monat;
            int Tag;
            // Monat is 3 while os is at most 31 and 4 above that, and Tag subtracts 31 only for
            // April. Example: os 40 gives Monat 4 and Tag 9.
            Monat = 2 + (os + 30) / 31;
            Tag = os - 31 * (Monat / 4);
            DateTime Ostersonntag = new DateTime(piYear, Monat, Tag);
            return Ostersonntag;
        }

        /// <summary>provides the Date of the last occurence of the given Weekday</summary>
        /// <param name="poStartDate">time to start</param>
        /// <param name="poTargetDayOfWeek">what you are looking for</param>
        /// <returns>last Date</returns>
        public static DateTime GetLastWeekday(DateTime poStartDate, DayOfWeek poTargetDayOfWeek)
        {
            // Returns the latest date on or before poStartDate that falls on poTargetDayOfWeek,
            // keeping poStartDate's time of day.
            DayOfWeek loStartDayOfWeek = poStartDate.DayOfWeek;
            if (loStartDayOfWeek == poTargetDayOfWeek)
            {
                return poStartDate;
            }
            int lDays = 0; // like CompareTo from IComparable
            if (loStartDayOfWeek < poTargetDayOfWeek)
            {
                // A target later in the week than the start means going back into the previous
                // week. Example: start Monday (1) and target Wednesday (3) give 3 - 1 - 7 = -5
                // days.
                lDays = (int)poTargetDayOfWeek - (int)loStartDayOfWeek - 7;
            }
            else if (loStartDayOfWeek > poTargetDayOfWeek)
            {
                // The target lies earlier in the same week. Example: Friday 22 November 2024 (5)
                // with target Wednesday (3) gives -2, so 20 November.
                lDays = (int)poTargetDayOfWeek - (int)loStartDayOfWeek;
            }
            return poStartDate.AddDays(lDays);
        }

        /// <summary>gets the German holiday for the current date using new eBL type</summary>
        /// <param name="poDate"></param>
        /// <param name="poBL"></param>
        /// <returns>name of the holiday</returns>
        public static string GetGermanHolidayName(DateTime poDate, eBL poBL = eBL.NONE)
        {
            // An empty string means no holiday, which is what GetWorkingDaysInPeriod tests for.
            // The state cases set a name only when their state test passes.
            string lsHolidayName = string.Empty;

            #region National
            // The when guards are tried top to bottom and the first one whose date matches wins.
            // Matching uses exact DateTime equality, so a date with a time of day never matches.
            // Nationwide holidays are returned whatever poBL is.
            switch (poDate)
            {
                case var d when d == new DateTime(poDate.Year, 1, 1):
                    return "Neujahr";

                // Karfreitag is two days before Easter Sunday; each guard that needs Easter
                // recomputes it.
                case var d when d == Ostersonntag(poDate.Year).AddDays(-2):
                    return "Karfreitag";
                    
                case var d when d == Ostersonntag(poDate.Year):
                    return "Ostersonntag";

                case var d when d == Ostersonntag(poDate.Year).AddDays(1):
                    return "Ostermontag";

                case var d when d == new DateTime(poDate.Year, 5, 1):
                    return "Tag der Arbeit";

                case var d when d == Ostersonntag(poDate.Year).AddDays(39):
                    return "Christi Himmelfahrt";

                // Returns "Pfingsten" for Easter Sunday plus 50 days, which is always a Monday.
                case var d when d == Ostersonntag(poDate.Year).AddDays(50):
                    return "Pfingsten";

                case var d when d == new DateTime(poDate.Year, 10, 3):
                    return "Tag der deutschen Einheit";

                case var d when d == new DateTime(poDate.Year, 12, 25):
                    return "1. Weihnachtsfeiertag";

                case var d when d == new DateTime(poDate.Year, 12, 26):
                    return "2. Weihnachtsfeiertag";

                // With no state given, nothing below is checked, so a state-only holiday returns
                // the empty name here.
                case var d when poBL == eBL.NONE:
                    return lsHolidayName;

                // bundeslandspezifisch:

                case var d when d == new DateTime(poDate.Year, 1, 6): // Heilige Drei
                    // (poBL & mask) == poBL holds only when every bit set in poBL belongs to the
                    // mask. Example: BY (2) gives 2 == 2, a holiday, while BE (4) gives 0, not 4,
                    // so the name stays empty. A combined value counts only when all its states
                    // keep the day.
                    if ((poBL & (eBL.BW | eBL.ST | eBL.BY)) == poBL)
                    {
                        lsHolidayName = "Heilige Drei Könige";
                    } 
                    break;

                case var d when d == new DateTime(poDate.Year, 3, 8): // Intern. Frauentag
                    if ((poBL & (eBL.BE)) == poBL)
                    {
                        lsHolidayName = "Internationaler Frauentag";
                    }
                    break;

                // Fronleichnam is Easter Sunday plus 60 days, a Thursday.
                case var d when d == Ostersonntag(poDate.Year).AddDays(60): // Fronleichnam
                    if ((poBL & (eBL.BW | eBL.BY | eBL.HE | eBL.NW | eBL.RP | eBL.SL)) == poBL)
                    {
                        lsHolidayName = "Fronleichnam";
                    }
                    break;

                case var d when d == new DateTime(poDate.Year, 8, 15): // Mariä Himmelfahrt
                    if ((poBL & (eBL.SL)) == poBL)
                    {
                        lsHolidayName = "Mariä Himmelfahrt";
                    } 
                    break;

                case var d when d == new DateTime(poDate.Year, 9, 20):
                    if ((poBL & (eBL.TH)) == poBL)
                    {
                        lsHolidayName = "Weltkindertag";
                    }
                    break;

                case var d when d == new DateTime(poDate.Year, 10, 31):
                    if ((poBL & (eBL.BB | eBL.MV | eBL.SN | eBL.ST | eBL.TH)) == poBL)
                    {
                        lsHolidayName = "Reformationstag";
                    }
                    break;

                case var d when d == new DateTime(poDate.Year, 11, 1):
                    if ((poBL & (eBL.BW | eBL.BY | eBL.NW | eBL.RP | eBL.SL)) == poBL)
                    {
                        lsHolidayName = "Allerheiligen";
                    }
                    break;

                // Buß und Bettag is the last Wednesday on or before 22 November, so it always
                // falls between 16 and 22 November. Example: in 2024, 22 November is a Friday,
                // which gives Wednesday 20 November.
                case var d when d == GetLastWeekday(new DateTime(poDate.Year, 11, 22), DayOfWeek.Wednesday):
                    if ((poBL & (eBL.SN)) == poBL)
                    {
                        lsHolidayName = "Buß und Bettag";
                    }
                    break;

                default:
                    break;
            }
            #endregion Holidays

            return lsHolidayName;
        }

        /// <summary>counts the working days of a period specified by bordinary and in-date</summary>
        /// <param name="pdAssessmentStartDate">dates</param>
        /// <param name="pdAssessmentEndDate">dates</param>
        /// <param name="peStateCode">target state</param>
        /// <returns>count of day, not contains the nationaday state</returns>
        public static int GetWorkingDaysInPeriod(DateTime pdAssessmentStartDate, DateTime pdAssessmentEndDate, ref List<DateTime> prDateList, eBL peStateCode = eBL.NONE)
        {
            // Walks day by day from start to end, both inclusive; the parameter is a copy, so the
            // caller's date is unchanged. An end before the start gives 0 and leaves the list
            // untouched. Dates are appended and never cleared, so a list that already holds dates
            // gets the new ones after them. A null list just skips collecting.
            int lWorkingDays = 0;
            for (; pdAssessmentStartDate <= pdAssessmentEndDate; pdAssessmentStartDate = pdAssessmentStartDate.AddDays(1))
            {
                // exclude Saturday and Sunday and Holidays
                if (pdAssessmentStartDate.DayOfWeek != DayOfWeek.Saturday && pdAssessmentStartDate.DayOfWeek != DayOfWeek.Sunday && string.IsNullOrEmpty(GetGermanHolidayName(pdAssessmentStartDate, peStateCode)))
                {
                    // A day counts only when it is Monday to Friday and GetGermanHolidayName
                    // returns an empty name for the given state.
                    ++lWorkingDays;
                    if (prDateList != null)
                    {
                        prDateList.Add(pdAssessmentStartDate);
                    }
                }
            }
            return lWorkingDays;
        }
    }

    /// <summary>
    /// Static helpers for picking readable text colours and for turning hue-based values into
    /// Color.
    /// </summary>
    public class ColorFunctions
    {
        /// <summary>improves the contrast between foreground and background</summary>
        public static Color ContrastColor(Color iColor)
        {
            // Color equality also compares name and known-colour state, so only Color.Transparent
            // itself matches here; other fully transparent colours go through the luminance test.
            if (iColor == System.Drawing.Color.Transparent)
                return System.Drawing.Color.Black;
            //not that great, because the alpha component is ignored

            // Counting the perceptive luminance - human eye favors green color... 
            double a = (0.299 * iColor.R + 0.587 * iColor.G + 0.114 * iColor.B) / 255;

            // Weighted luminance in 0 to 1 picks the text colour. Example: yellow (255, 255, 0)
            // gives about 0.89, so black text; pure blue gives 0.114, so white.
            if (a > 0.5)
                return Color.Black; // bright colors - black font
            else
                return Color.White; // dark colors - white font
        }

        /// <summary>
        /// Clamps piValue into piMin to piMax; for example, 300 clamped to 0 to 255 gives 255.
        /// </summary>
        private static int IntValueBetween(int piValue, int piMin, int piMax)
        {
            if (piValue < piMin) return piMin;
            else if (piValue > piMax) return piMax;
            else return piValue;
        }

        /// <summary>
        /// Same clamp for doubles; NaN passes through unchanged because both comparisons are false.
        /// </summary>
        private static double DblValueBetween(double pdValue, double pdMin, double pdMax)
        {
            if (pdValue < pdMin) return pdMin;
            else if (pdValue > pdMax) return pdMax;
            else return pdValue;
        }

        /// <summary>
        /// Shifts saturation and brightness by the given offsets and rebuilds the colour with alpha
        /// forced to 255, dropping the input's transparency. Out-of-range results are clamped in
        /// ColorFromAHSB.
        /// </summary>
        public static Color SBColorFromColor(Color color, double scorrection, double bcorrection)
        {
            return ColorFunctions.ColorFromAHSB(255, color.GetHue(), color.GetSaturation() + scorrection, color.GetBrightness() + bcorrection);
        }

        /// <summary>
        /// All inputs are clamped first. temp1 becomes the largest channel, iTemp3 the smallest (2b
        /// minus temp1), and temp2 the middle channel, which rises or falls across each 60 degree
        /// sector. Example: h 90, s 1 and b 0.5 give temp1 1, iTemp3 0 and temp2 0.5, so case 1
        /// returns (128, 255, 0).
        /// </summary>
        public static Color ColorFromAHSB(int a, double h, double s, double b)
        {
            a = ColorFunctions.IntValueBetween(a, 0, 255);
            h = ColorFunctions.DblValueBetween(h, 0, 360);
            s = ColorFunctions.DblValueBetween(s, 0, 1);
            b = ColorFunctions.DblValueBetween(b, 0, 1);

            // With no saturation every channel equals b, so b 0.5 gives grey (128, 128, 128).
            if (s == 0)
            {
                return Color.FromArgb(a, (Convert.ToInt32(b * 255)), (Convert.ToInt32(b * 255)), (Convert.ToInt32(b * 255)));
            }

            double temp1, temp2, iTemp3;

            if (0.5 < b)
            {
                temp1 = b - (b * s) + s;
                iTemp3 = b + (b * s) - s;
            }
            else
            {
                temp1 = b + (b * s);
                iTemp3 = b - (b * s);
            }

            // convert hue from 0..360 degree to .0..1
            int iHueFlag = (int)Math.Round(Math.Floor(h / 60)); // used to determine what to later calculate with the short/long(THX) variables
            if (300 <= h) h -= 360; // hue is greater or equal than 300 becomes a negative value
            h /= 60;
            h -= 2 * (Math.Floor((((double)iHueFlag + 1.0f) % 6.0f) / 2.0f));

            // In even sectors temp2 rises from the smallest channel toward the largest. In odd
            // sectors, where h is negative, it falls from the largest toward the smallest.
            if (iHueFlag % 2 == 0) temp2 = (double)h * (temp1 - iTemp3) + iTemp3;
            else temp2 = iTemp3 - (double)h * (temp1 - iTemp3);

            // dependant on h use long/short to calc a color
            int red = Convert.ToInt32(temp1 * 255);
            // The names do not match the channels: red holds the largest value, blue the middle
            // value temp2 and green the smallest. Each case below passes them to FromArgb in the
            // red, green, blue order its sector needs.
            int blue = Convert.ToInt32(temp2 * 255);
            int green = Convert.ToInt32(iTemp3 * 255);

            // Sector 6 (hue exactly 360) falls to the default with temp2 equal to the smallest
            // channel, giving the same colour as hue 0.
            switch (iHueFlag)
            {
                case 1: return Color.FromArgb(a, blue, red, green);
                case 2: return Color.FromArgb(a, green, red, blue);
                case 3: return Color.FromArgb(a, green, blue, red);
                case 4: return Color.FromArgb(a, blue, green, red);
                case 5: return Color.FromArgb(a, red, green, blue);
                default: return Color.FromArgb(a, red, blue, green);
            }
        }

        /// <summary>
        /// Converts HSL to RGB after clamping the inputs. When l is 0, temp2 is 0 and the colour
        /// stays black, since r, g and b start at l.
        /// </summary>
        public static Color ColorFromAHSL(int a, double h, double sl, double l)
        {
            a = ColorFunctions.IntValueBetween(a, 0, 255);
            h = ColorFunctions.DblValueBetween(h, 0, 360);
            sl = ColorFunctions.DblValueBetween(sl, 0, 1);
            l = ColorFunctions.DblValueBetween(l, 0, 1);

            double r, g, b;
            double temp1, temp2;

            r = g = b = l;
            // Calculate temporary values.
            temp2 = Convert.ToDouble((l <= 0.5) ? l * (1.0 + sl) : l + sl - l * sl);

            if (temp2 > 0)
            {
                // temp2 is the largest channel and temp1 the smallest, 2l minus temp2. Since
                // saturation times temp2 equals their difference, delta grows from 0 to that
                // difference across a sector.
                temp1 = l + l - temp2;
                double saturation = (temp2 - temp1) / temp2;
                h = h % 360 / 60;
                // h runs from 0 to below 6 after the division (360 degrees is 0), one sector of
                // 60 degrees each, and fraction is the part of its sector already passed.
                int sextant = (int)Math.Floor(h);
                double fraction = h - sextant;
                double delta = temp2 * saturation * fraction;
                double rising = temp1 + delta;
                double falling = temp2 - delta;

                // In each sector one channel sits at temp2, one at temp1 and the third moves.
                // Example: h 210, sl 1 and l 0.5 give sextant 3 and fraction 0.5, so g falls to
                // 0.5 and the result is (0, 128, 255).
                switch (sextant)
                {
                    case 0: r = temp2; g = rising; b = temp1; break;
                    case 1: r = falling; g = temp2; b = temp1; break;
                    case 2: r = temp1; g = temp2; b = rising; break;
                    case 3: r = temp1; g = falling; b = temp2; break;
                    case 4: r = rising; g = temp1; b = temp2; break;
                    case 5: r = temp2; g = temp1; b = falling; break;
                    default: break;
                }
            }

            // Math.Round rounds halves to even, so 127.5 becomes 128.
            return Color.FromArgb(a, (int)Math.Round(r * 255), (int)Math.Round(g * 255), (int)Math.Round(b * 255));
        }
    }

    /// <summary>
    /// Static helpers for the file system and the registry.
    /// </summary>
    public class FileFunctions
    {
        /// <summary>get number of lines of large textfiles</summary>
        /// <param name="psFQFilename">full qualified filename</param>
        /// <returns>number of lines</returns>
        public static long FileLineCount(string psFQFilename)
        {
            // stackoverflow/questions/4967969/readall-and-readlines-in-c-sharp
            int iLine_Count = 0;
            // The result is the number of carriage-return bytes in the file, read in 16 KiB
            // chunks. A file with only line-feed endings gives 0, and a last line without one is
            // not counted. A missing file makes the FileStream constructor throw.
            using (System.IO.FileStream fs = new System.IO.FileStream(psFQFilename, System.IO.FileMode.Open, System.IO.FileAccess.Read))
            {
                int buf_size = 1024 * 16;
                byte[] buffer = new byte[buf_size + 1];
                var size = 0;
                do
                {
                    size = fs.Read(buffer, 0, buf_size);
                    var offset = -1;
                    do
                    {
                        // Casting to byte keeps this a byte search; an int value would be compared
                        // as a boxed int and match no byte. The search covers only the bytes read
                        // in this pass and restarts after each hit. At end of file size is 0, so
                        // nothing is searched and the outer loop ends.
                        offset = Array.IndexOf(buffer, (byte)0x0D, offset + 1, size - offset - 1); // byte or int thats the trap!
                        if (offset >= 0)
                        {
                            iLine_Count += 1;
                        }
                    }
                    while (offset >= 0);
                }
                while (size != 0);
                fs.Close();
            }
            return iLine_Count;
        }

        /// <summary>
        /// Reads HKEY_CLASSES_ROOT: the extension key's default value names a file type, and that
        /// type's shell\open\command default value is read next. A leading dot is added when
        /// missing. Any failure along the way, such as an empty or null extension or a missing key,
        /// is caught and returns an empty string.
        /// </summary>
        public static string GetAssociatedProgram(string FileExtension)
        {
            // getting the program details from the registry
            Microsoft.Win32.RegistryKey objFileKey = Microsoft.Win32.Registry.ClassesRoot;
            Microsoft.Win32.RegistryKey objFileTypeKey = Microsoft.Win32.Registry.ClassesRoot;
            try
            {
                if (FileExtension.Substring(0, 1) != ".")
                    FileExtension = "." + FileExtension;
                // getting the path of the program
                objFileKey = objFileKey.OpenSubKey(FileExtension.Trim());
                string lsProgramString = objFileKey.GetValue(string.Empty).ToString();
                objFileTypeKey = objFileTypeKey.OpenSubKey(lsProgramString + "\\shell\\open\\command");
                // A command that starts with a quote splits into an empty first piece, so the
                // quoted path in the second piece is returned. Otherwise the first piece is
                // returned with %1 removed and spaces kept. Example: "app.exe" "%1" yields
                // app.exe, while app.exe %1 yields "app.exe " with a trailing space.
                string[] lsValues = objFileTypeKey.GetValue(null).ToString().Split(new char[] { '\"' });

                // Open Office defines a spearate Path to the executable
                if (lsValues[0].Trim().Length > 0) 
                    return lsValues[0].Replace("%1", string.Empty);
                else
                    return lsValues[1].Replace("%1", string.Empty);
            }
            catch
            {
                // no default - there could be multiple applications related to this microsoft file type
                return string.Empty;
            }
        }
    }

    /// <summary>
    /// Helpers for keyboard focus in WinForms.
    /// </summary>
    public class GUIFunctions
    {
        /// <summary>focus that the user can type in without direct click on the element</summary>
        /// <param name="poControl">control to put selection on</param>
        /// <param name="pbSelectText">selection of the text</param>
        public static void SetFocus(Control poControl, bool pbSelectText = false)
        {
            // Focus comes first because the SendKeys call below types into whichever control holds
            // focus.
            poControl.Focus();
            TextBox loTB = poControl as TextBox; // only TextBox could be selected
            if (loTB != null)
            {
                // Selecting the whole text lets typing replace it; otherwise an END keystroke puts
                // the caret after the last character. Controls that are not a TextBox only receive
                // focus.
                if (pbSelectText)
                {
                    loTB.SelectionStart = 0;
                    loTB.SelectionLength = loTB.Text.Length;
                }
                else
                {
                    SendKeys.Send("{END}");
                }
            }
        }

        /// <summary>find the current  focused control</summary>
        /// <param name="poCtrl">control to start with</param>
        /// <returns>Control that has the focus</returns>
        public static Control FindFocussedControl(Control poCtrl)
        {
            // Walks down through ActiveControl only while the current control is a
            // ContainerControl whose exact type is SplitContainer or PanelEx. Any other control,
            // including other container types such as a Form, is returned as it is. A null
            // ActiveControl ends the walk and returns null.
            ContainerControl loCtrl = poCtrl as ContainerControl;

            if (loCtrl == null)
                return poCtrl;

            // recurse down to the child
            while (loCtrl != null && (loCtrl.GetType() == typeof(SplitContainer) || loCtrl.GetType() == typeof(PanelEx)))
            {
                poCtrl = loCtrl.ActiveControl;
                loCtrl = poCtrl as ContainerControl;
            }

            return poCtrl;
        }
    }
}
