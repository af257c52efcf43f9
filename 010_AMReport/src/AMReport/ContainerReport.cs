using PritaNex;
using AMEngine;
using auditDAO.Records;
using HTMLReport;
using System.Collections.Generic;
using System.Drawing;

namespace AMReport
{
    /// <summary>
    /// Report on one assessment with user data, external references and, if licensed, per-user time
    /// totals.
    /// </summary>
    public class ContainerReport : BaseReport
    {
        private readonly AssessmentsRecord moAR;
        private readonly System.Collections.Generic.SortedDictionary<string, AssessmentUserRecord> moDictUserData;
        private readonly System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<ExternalReferencesRecord>> moExternalReferencesData;
        private readonly bool mbPlanningIsLicensed;
        private readonly System.Collections.Generic.SortedDictionary<string, double[]> moTimeEntrySD;

        private readonly Color moColorGreen = Color.FromArgb(155, 187, 89);
        private readonly Color moColorBlue = Color.FromArgb(53, 113, 176);
        private readonly System.Drawing.Font moTahoma18Regular = new System.Drawing.Font("Tahoma", 18, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);


        public ContainerReport(AssessmentsRecord poAR, System.Collections.Generic.SortedDictionary<string, AssessmentUserRecord> poUserData, System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<ExternalReferencesRecord>> poExternalReferencesData, AMEngine.Engine poAMEngine, bool pbTimeEntriesAreLicensed, bool pbPlanningIsLicensed)
        {
            moAR = poAR;
            moDictUserData = poUserData;
            mbPlanningIsLicensed = pbPlanningIsLicensed;
            moExternalReferencesData = poExternalReferencesData;
            moAMEngine = poAMEngine;

            // moTimeEntrySD stays null when time entries are not licensed or none exist.
            if (pbTimeEntriesAreLicensed)
            {
                System.Collections.Generic.List<TimeEntriesRecord> loTimeEntries = moAMEngine.DAOReadTimeEntries(moAR.ID);

                if (loTimeEntries.Count > 0)
                {
                    // For each user, index 0 totals charged hours and index 1 totals all booked
                    // hours. For example, entries of 2h charged and 3h uncharged give [2, 5].
                    // Deleted entries are skipped.
                    moTimeEntrySD = new System.Collections.Generic.SortedDictionary<string, double[]>();
                    foreach (TimeEntriesRecord loTimeEntry in loTimeEntries)
                    {
                        if (!loTimeEntry.DeletedFlag)
                        {
                            if (moTimeEntrySD.ContainsKey(loTimeEntry.UserName))
                            {
                                if (loTimeEntry.ChargedFlag) moTimeEntrySD[loTimeEntry.UserName][0] += loTimeEntry.Hours;
                                moTimeEntrySD[loTimeEntry.UserName][1] += loTimeEntry.Hours;
                            }
                            else
                            {
                                if (loTimeEntry.ChargedFlag) moTimeEntrySD.Add(loTimeEntry.UserName, new double[] { loTimeEntry.Hours, loTimeEntry.Hours });
                                else moTimeEntrySD.Add(loTimeEntry.UserName, new double[] { 0, loTimeEntry.Hours });
                            }
                        }
                    }
                }
            }
        }
    }
}
