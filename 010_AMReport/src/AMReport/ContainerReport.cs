/*
 * Builds an HTML details report for one assessment. It contains a state-dependent info table with
 * variable counts, a table of the assessment's users and grouped external references. When time
 * entries were read, it adds a bar chart of booked hours. The constructor sums each user's
 * non-deleted hours into moTimeEntrySD; GenerateReport only reads that map, and whether it is null
 * decides if the hour columns and the chart tile appear. CreateTimeEntriesChart draws the chart
 * into a PNG in the report directory before the HTML file itself is written.
 */
using PritaNex;
using AMEngine;
using auditDAO.Records;
using HTMLReport;
using System.Collections.Generic;
using System.Drawing;

namespace AMReport
{
    public class ContainerReport : BaseReport
    {
        private readonly AssessmentsRecord moAR;
        /// <summary>
        /// User data keyed by user name; the sorted dictionary lists users in key order.
        /// </summary>
        private readonly System.Collections.Generic.SortedDictionary<string, AssessmentUserRecord> moDictUserData;
        /// <summary>
        /// External references grouped under a key string; each key becomes a heading row in the
        /// references table.
        /// </summary>
        private readonly System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<ExternalReferencesRecord>> moExternalReferencesData;
        /// <summary>
        /// When true, predicted effort and workdays are added to the info table.
        /// </summary>
        private readonly bool mbPlanningIsLicensed;
        /// <summary>
        /// Per user name, a two-element array: [0] is charged hours, [1] is all hours. It stays
        /// null unless time entries are licensed and at least one entry was read.
        /// </summary>
        private readonly System.Collections.Generic.SortedDictionary<string, double[]> moTimeEntrySD;

        /// <summary>
        /// Chart colours: green for the charged part, blue for all hours.
        /// </summary>
        private readonly Color moColorGreen = Color.FromArgb(155, 187, 89);
        private readonly Color moColorBlue = Color.FromArgb(53, 113, 176);
        /// <summary>
        /// Font for the names and hour figures drawn into the chart.
        /// </summary>
        private readonly System.Drawing.Font moTahoma18Regular = new System.Drawing.Font("Tahoma", 18, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);


        /// <summary>
        /// Stores the data as given. Only with the time-entry licence does it read the assessment's
        /// time entries through the engine, so that query runs at construction, not when the report
        /// is generated.
        /// </summary>
        public ContainerReport(AssessmentsRecord poAR, System.Collections.Generic.SortedDictionary<string, AssessmentUserRecord> poUserData, System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<ExternalReferencesRecord>> poExternalReferencesData, AMEngine.Engine poAMEngine, bool pbTimeEntriesAreLicensed, bool pbPlanningIsLicensed)
        {
            moAR = poAR;
            moDictUserData = poUserData;
            mbPlanningIsLicensed = pbPlanningIsLicensed;
            moExternalReferencesData = poExternalReferencesData;
            moAMEngine = poAMEngine;

            if (pbTimeEntriesAreLicensed)
            {
                System.Collections.Generic.List<TimeEntriesRecord> loTimeEntries = moAMEngine.DAOReadTimeEntries(moAR.ID);

                // With no entries, moTimeEntrySD stays null and the report omits the hour columns
                // and chart. If every entry is deleted, the map exists but is empty, so the
                // columns appear with "-" and the chart has no rows.
                if (loTimeEntries.Count > 0)
                {
                    moTimeEntrySD = new System.Collections.Generic.SortedDictionary<string, double[]>();
                    foreach (TimeEntriesRecord loTimeEntry in loTimeEntries)
                    {
                        // Deleted entries are skipped. Every other entry adds to the total, and
                        // only charged entries add to the charged sum; for one user, 2 charged
                        // hours followed by 3 uncharged give {2, 5}.
                        if (!loTimeEntry.DeletedFlag)
                        {
                            if (moTimeEntrySD.ContainsKey(loTimeEntry.UserName))
                            {
                                if (loTimeEntry.ChargedFlag) moTimeEntrySD[loTimeEntry.UserName][0] += loTimeEntry.Hours;
                                moTimeEntrySD[loTimeEntry.UserName][1] += loTimeEntry.Hours;
                            }
                            else
                            {
                                // A user's first entry seeds the array: a charged entry of h hours
                                // gives {h, h}, an uncharged one gives {0, h}.
                                if (loTimeEntry.ChargedFlag) moTimeEntrySD.Add(loTimeEntry.UserName, new double[] { loTimeEntry.Hours, loTimeEntry.Hours });
                                else moTimeEntrySD.Add(loTimeEntry.UserName, new double[] { 0, loTimeEntry.Hours });
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns Html.CreateHTMLFile's result for "container_report". piTargetWidth only sets the
        /// chart width, which falls back to 600 pixels when it is zero or negative.
        /// </summary>
        public override string GenerateReport(string psPath, int piTargetWidth = 0)
        {
            HTMLReport.Html html = new HTMLReport.Html();
            html.Head.AddElement(new Stylesheet(Path.GetFullPath("./repository/templates/reports/AMstyles.css")));
            html.Body.AddTitle(string.Format("<0> {0} - {1}", moAR.Name, moLabels.T_DetailsReport), 1, new HTMLReport.Image(moLabels.T_Assessment, Path.GetFullPath("./repository/icons/24/assessment.png"), 24, 24).AddAttribute(new StyleAttribute("vertical-align: top")).AddAttribute(new ClassAttribute("headline_icon")));

            // The same icons and state texts as in the other reports' assessment lists.
            string lsStateIcon = "";
            // A state without a case here keeps its enum name as text and an empty icon path;
            // Created gets a localized text but no icon.
            string lsStateText = moAR.State.ToString();
            switch (moAR.State)
            {
                case AssessmentsRecord.AssessmentState.Created:
                    lsStateText = moLabels.T_Created;
                    break;
                case AssessmentsRecord.AssessmentState.Stopped:
                    lsStateIcon = Path.GetFullPath("./repository/icons/16/assessment_deactivated.png");
                    lsStateText = moLabels.T_Deactivated;
                    break;
                case AssessmentsRecord.AssessmentState.Activated:
                    lsStateIcon = Path.GetFullPath("./repository/icons/16/assessment_activated.png");
                    lsStateText = moLabels.T_Activated;
                    break;
                case AssessmentsRecord.AssessmentState.Completed:
                    lsStateIcon = Path.GetFullPath("./repository/icons/16/assessment_locked.png");
                    lsStateText = moLabels.T_Locked;
                    break;
            }

            Table assessmentTable = new Table("assessment");
            assessmentTable.AdjustColWidth("25px", "135px", "33%", "22%", "22%", "23%")
                .AddHeader(new HTMLReport.Image("icon", lsStateIcon, 16, 16), moLabels.T_Assessment, "", "", "")
                .AddRow("", moLabels.T_TimeFrame, $"{moAR.StartDate.ToString("dd.MM.yyyy")} - {moAR.EndDate.ToString("dd.MM.yyyy")}")
                .AddRow("", moLabels.T_Status, lsStateText)
                .AddRow("", moLabels.T_Description, string.IsNullOrWhiteSpace(moAR.Description) ? "-" : moAR.Description)
                .AddRow("", moLabels.T_Subject, string.IsNullOrWhiteSpace(moAR.Subject) ? "-" : moAR.Subject)
                .AddRow("", moLabels.T_Template, string.IsNullOrWhiteSpace(moAR.TemplateName) ? "-" : moAR.TemplateName, moLabels.T_Version, moAR.TemplateVersion.ToString().Replace(",", "."), "")
                .AddRow("", moLabels.T_CreateDate, moAR.CreateDate.ToString("dd.MM.yyyy HH:mm"), moLabels.T_CreatedBy, string.IsNullOrEmpty(moAR.CreatedBy) ? moLabels.T_System : moAR.CreatedBy, "")
                .AddRow("", moLabels.T_LastModified, moAR.ModifyDate.ToString("dd.MM.yyyy HH:mm"), moLabels.T_ModifiedBy, string.IsNullOrEmpty(moAR.ModifiedBy) ? moLabels.T_System : moAR.ModifiedBy, "")
                .AddRow("", moLabels.T_Notes, moAR.ActiveNotesCount)
                .AddRow("", moLabels.T_ExternalReferences, moAR.ActiveReferencesCount)
                .AddRow("", moLabels.T_AdaptionNodes, moAR.ActiveAdaptionNodesCount)
                .AddRow("", moLabels.T_AdaptionFlags, moAR.ActiveAdaptionFlagsCount);
            if (mbPlanningIsLicensed)
            {
                // PredictedEffort is rounded to two decimals, so 7.456 shows as 7.46 followed by
                // the hours label.
                assessmentTable.AddRow("", moLabels.T_PredictedEffort, Math.Round(moAR.PredictedEffort, 2).ToString() + " " + moLabels.T_Hours, moLabels.T_Workdays, moAR.Workdays, "");
            }
            assessmentTable.AddRow("");

            Table valueTable = new Table("values");
            valueTable.AdjustColWidth("25px", "20%", "20%", "20%", "20%", "20%")
                .AddHeader(new HTMLReport.Image("icon", Path.GetFullPath("./repository/icons/16/variable.png"), 16, 16), moLabels.T_Questions, moLabels.T_UserAssigned, moLabels.T_ImportAssigned, moLabels.T_OptionalAssigned, moLabels.T_Unassigned)
                .AddRow(" ", moAR.ActiveVariablesTotal, moAR.ActiveVariablesUserAssigned, moAR.ActiveVariablesImportAssigned, moAR.ActiveVariablesOptionalAssigned, moAR.ActiveVariablesUnassigned);

            // One row per assessment user (the key is the user's name). Planning figures are shown
            // only with the planning licence, booked hours only when time entries were read.
            List<object> laHeader = new List<object> { new HTMLReport.Image("icon", Path.GetFullPath("./repository/icons/16/user.png"), 16, 16), moLabels.T_User, moLabels.T_VariableUserCount, moLabels.T_UserAssigned, moLabels.T_LastSynchronized };
            // Header columns are added under the same conditions as the row cells below, so header
            // and rows keep the same length.
            if (mbPlanningIsLicensed)
            {
                laHeader.Add(moLabels.T_PredictedEffort);
                laHeader.Add(moLabels.T_Availability);
            }
            if (moTimeEntrySD != null)
            {
                laHeader.Add(moLabels.T_Charged);
                laHeader.Add(moLabels.T_KeyedInTimes);
            }
            Table userTable = new Table("users").AddHeader(laHeader.ToArray());
            if (moDictUserData != null)
            {
                foreach (KeyValuePair<string, AssessmentUserRecord> loUser in moDictUserData)
                {
                    // Inactive users are marked with stars, as in the user report.
                    List<object> laRow = new List<object> { "", loUser.Value.UserIsActive ? loUser.Key : "*" + loUser.Key + "*", loUser.Value.ActiveVarsUserAssigned, loUser.Value.VarsUserReported, loUser.Value.LastSync == DateTime.MinValue ? "-" : loUser.Value.LastSync.ToString("dd.MM.yyyy HH:mm") };
                    // Zero or negative effort and availability are shown as "-" rather than "0
                    // hours".
                    if (mbPlanningIsLicensed)
                    {
                        laRow.Add(loUser.Value.PredictedEffort > 0 ? Math.Round(loUser.Value.PredictedEffort, 2).ToString() + " " + moLabels.T_Hours : "-");
                        laRow.Add(loUser.Value.Availability > 0 ? Math.Round(loUser.Value.Availability, 2).ToString() + " " + moLabels.T_Hours : "-");
                    }
                    if (moTimeEntrySD != null)
                    {
                        double[] laHours;
                        // Time entries are matched by the same user-name key. A user without
                        // entries gets "-" in both hour columns; otherwise both sums are rounded
                        // to two decimals.
                        if (moTimeEntrySD.TryGetValue(loUser.Key, out laHours))
                        {
                            laRow.Add(Math.Round(laHours[0], 2));
                            laRow.Add(Math.Round(laHours[1], 2));
                        }
                        else
                        {
                            laRow.Add("-");
                            laRow.Add("-");
                        }
                    }
                    userTable.AddRow(laRow.ToArray());
                }
            }

            // Each key heads its group of references.
            Table referenceTable = new Table("references");
            referenceTable.AdjustColWidth("25px", "25%", "35%", "20%", "20%")
                .AddHeader(new HTMLReport.Image("icon", Path.GetFullPath("./repository/icons/16/external_reference.png"), 16, 16), moLabels.T_Name, moLabels.T_Link, moLabels.T_ModifiedBy, moLabels.T_ModifyDate);
            // Without reference data, the table keeps only its header.
            if (moExternalReferencesData != null)
            {
                foreach (KeyValuePair<string, List<ExternalReferencesRecord>> loGroup in moExternalReferencesData)
                {
                    // The group heading row puts the key in the name column and leaves the other
                    // cells empty. One row per reference follows, with dates in the fixed
                    // dd.MM.yyyy HH:mm form.
                    referenceTable.AddRow("", loGroup.Key, "", "", "");
                    foreach (ExternalReferencesRecord loRef in loGroup.Value)
                    {
                        referenceTable.AddRow("", loRef.Name, loRef.ReferenceString, loRef.ModifiedBy, loRef.ModifyDate.ToString("dd.MM.yyyy HH:mm"));
                    }
                }
            }

            TileGrid tiles = new TileGrid();
            // Three rows for info, users and references. A fourth row is created only for the
            // chart, so tile row indexes 0 to 3 match the rows created.
            tiles.CreateRow().CreateRow().CreateRow();
            tiles.AddTile(new Tile(moLabels.T_AssessmentInfo).AddElement(assessmentTable).AddElement(valueTable), 0, 0);
            tiles.AddTile(new Tile(moLabels.T_Users).AddElement(userTable), 1, 0);
            tiles.AddTile(new Tile(moLabels.T_ExternalReferences).AddElement(referenceTable), 2, 0);
            if (moTimeEntrySD != null)
            {
                tiles.CreateRow();
                // The chart gets the report directory psPath, where its PNG is saved.
                tiles.AddTile(new Tile(moLabels.T_TimeEntries + " (" + moLabels.T_Charged + " / " + moLabels.T_Total + ")").AddElement(CreateTimeEntriesChart(psPath, piTargetWidth > 0 ? piTargetWidth : 600)), 3, 0);
            }

            html.Body.AddElement(tiles).AddElement(new Footer(), false).AddElement(new Hyperlink(moAMEngine.AppHandler.SystemSettings.GetProductURL, new HTMLReport.Image("logo", Path.GetFullPath("./repository/images/audit_manager_logo.svg"), 150, 36)));
            return (html.CreateHTMLFile(psPath, "container_report"));
        }

        /// <summary>
        /// Draws the booked hours per user as a bar chart of the given width into the report
        /// directory: the name left, a blue bar for all hours with the charged part green over it,
        /// and "charged / all" right. Bars are scaled to the user with the most hours.
        /// </summary>
        private HTMLReport.Image CreateTimeEntriesChart(string psPath, int piWidth)
        {
            const int liRowHeight = 40;
            const int liMargin = 10;
            // For 600 pixels and three users: height is 3*40+2*10 = 140, name and value columns
            // are 150 pixels each, and the bar area is 600-150-150-20 = 280.
            int liHeight = moTimeEntrySD.Count * liRowHeight + 2 * liMargin;
            int liLabelWidth = piWidth / 4;
            int liValueWidth = piWidth / 4;
            int liBarWidth = piWidth - liLabelWidth - liValueWidth - 2 * liMargin;
            // The largest total sets the full bar length; a user with 5 hours against a maximum of
            // 10 gets a 140-pixel blue bar.
            double ldMaxHours = 0;
            foreach (double[] laHours in moTimeEntrySD.Values)
                ldMaxHours = Math.Max(ldMaxHours, laHours[1]);

            // The file name is fixed, so each container report generated into the same directory
            // replaces the previous chart.
            string lsFile = Path.Combine(psPath, "container_report_hours.png");
            // Creates the report directory if it is missing, because the chart is saved before
            // CreateHTMLFile runs.
            Directory.CreateDirectory(psPath);
            using (Bitmap loBitmap = new Bitmap(piWidth, liHeight))
            using (Graphics loGraphics = Graphics.FromImage(loBitmap))
            using (SolidBrush loBlue = new SolidBrush(moColorBlue))
            using (SolidBrush loGreen = new SolidBrush(moColorGreen))
            using (StringFormat loLeft = new StringFormat(StringFormatFlags.NoWrap) { LineAlignment = StringAlignment.Center, Trimming = StringTrimming.EllipsisCharacter })
            using (StringFormat loRight = new StringFormat(StringFormatFlags.NoWrap) { LineAlignment = StringAlignment.Center, Alignment = StringAlignment.Far })
            {
                loGraphics.Clear(Color.White);
                loGraphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;
                int liTop = liMargin;
                foreach (KeyValuePair<string, double[]> loUser in moTimeEntrySD)
                {
                    loGraphics.DrawString(loUser.Key, moTahoma18Regular, Brushes.Black, new RectangleF(liMargin, liTop, liLabelWidth, liRowHeight), loLeft);
                    // When every total is zero, the bars are skipped, which also avoids dividing
                    // by zero; names and "0 / 0" are still drawn.
                    if (ldMaxHours > 0)
                    {
                        // Bars are inset 8 pixels at top and bottom of the 40-pixel row. The green
                        // charged bar is drawn second, so it covers the start of the blue total
                        // bar.
                        loGraphics.FillRectangle(loBlue, liMargin + liLabelWidth, liTop + 8, (float)(loUser.Value[1] / ldMaxHours * liBarWidth), liRowHeight - 16);
                        loGraphics.FillRectangle(loGreen, liMargin + liLabelWidth, liTop + 8, (float)(loUser.Value[0] / ldMaxHours * liBarWidth), liRowHeight - 16);
                    }
                    // Charged and total hours are shown right-aligned in the last quarter, for
                    // example "2 / 5".
                    loGraphics.DrawString(Math.Round(loUser.Value[0], 2) + " / " + Math.Round(loUser.Value[1], 2), moTahoma18Regular, Brushes.Black, new RectangleF(piWidth - liMargin - liValueWidth, liTop, liValueWidth, liRowHeight), loRight);
                    liTop += liRowHeight;
                }
                // Through a managed stream: under Mono, GDI+ (libgdiplus) opens no backslash path itself.
                using (System.IO.FileStream loFile = System.IO.File.Create(lsFile))
                    loBitmap.Save(loFile, System.Drawing.Imaging.ImageFormat.Png);
            }
            // The returned image points to the saved file at its full pixel size.
            return new HTMLReport.Image(moLabels.T_TimeEntries, lsFile, piWidth, liHeight);
        }
    }
}
