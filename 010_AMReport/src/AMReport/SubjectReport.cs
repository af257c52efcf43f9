/*
 * Builds an HTML detail report for one subject. A group shows creation and modification dates and
 * its description. A single subject lists every assessment, then every archive, that the engine
 * returns for a query on the subject's ID. Each row shows an icon, name, description, template and
 * date range. Both lists use the same Query object.
 */
using System.IO;
using PritaNex;
using auditDAO.Queries;
using auditDAO.Records;
using HTMLReport;

namespace AMReport
{
    public class SubjectReport : BaseReport
    {
        /// <summary>
        /// The subject record read by GenerateReport; stored as given by the constructor.
        /// </summary>
        protected SubjectsRecord moSR;
        public SubjectReport(SubjectsRecord poSR, AMEngine.Engine poEngine)
        {
            moSR = poSR;
            moAMEngine = poEngine;
        }

        public override string GenerateReport(string psPath, int piTargetWidth = 0)
        {
            Image image = moSR.IsGroup
                ? new Image("group_icon", Path.GetFullPath("./repository/icons/24/dataset_group.png"), 24, 24)
                : new Image(moLabels.T_Subject, Path.GetFullPath("./repository/icons/24/subject.png"), 24, 24);

            Html html = new Html();
            html.Head.AddElement(new Stylesheet(Path.GetFullPath("./repository/templates/reports/AMstyles.css")));
            html.Body.AddTitle("<0> " + $"{moSR.Name} ", 1, image.AddAttribute(new StyleAttribute("vertical-align: top")).AddAttribute(new ClassAttribute("headline_icon")));

            TileGrid tiles = new TileGrid();
            tiles.CreateRow();
            Table infoTable = new Table("details");

            if (moSR.IsGroup)
            {
                // Dates here use the fixed dd.MM.yyyy HH:mm format, while rows of the
                // single-subject table use the culture's short date pattern.
                infoTable.AdjustColWidth("25px", "135px", "33%", "22%", "22%", "23%")
                    .AddRow("", moLabels.T_CreateDate, moSR.CreateDate.ToString("dd.MM.yyyy HH:mm"), moLabels.T_ModifyDate, moSR.ModifyDate.ToString("dd.MM.yyyy HH:mm"))
                    .AddRow("", moLabels.T_Description, string.IsNullOrEmpty(moSR.Description) ? "-" : moSR.Description, "", "");

                tiles.AddTile(new Tile(moLabels.T_GroupInfo).AddElement(infoTable), 0, 0);
            }
            else
            { // not IsGroup
                string psIconPath = "";

                infoTable.AdjustColWidth("25px", "20%", "20%", "20%", "20%", "20%")
                    .AddHeader(new Image(moLabels.T_Assessment, Path.GetFullPath("./repository/icons/16/assessment.png"), 16, 16), moLabels.T_Assessment, moLabels.T_Description, moLabels.T_Template, moLabels.T_DateFrom, moLabels.T_DateUntil);

                // One OR condition matching column id_gegenstand to the subject's ID; the same
                // query is passed to both DAOReadAssessments and GetArchives4Report.
                Query loQuery = new Query();
                loQuery.OrConditions.Add(new WhereCondition("id_gegenstand", ConditionOperators.Equal, moSR.ID));

                foreach (var item in moAMEngine.DAOReadAssessments(loQuery))
                {
                    // A state without a case here, such as Created, keeps the icon path of the
                    // previous row, or the empty start value for the first row.
                    switch (item.State)
                    {
                        case AssessmentsRecord.AssessmentState.Stopped:
                            psIconPath = Path.GetFullPath(".\\repository\\icons\\16\\assessment_deactivated.png");
                            break;
                        case AssessmentsRecord.AssessmentState.Activated:
                            psIconPath = Path.GetFullPath(".\\repository\\icons\\16\\assessment_activated.png");
                            break;
                        case AssessmentsRecord.AssessmentState.Completed:
                            psIconPath = Path.GetFullPath(".\\repository\\icons\\16\\assessment_locked.png");
                            break;
                    }
                    // Empty or whitespace descriptions and template names are shown as "-".
                    infoTable.AddRow(new Image(moLabels.T_Assessment, psIconPath, 16, 16), item.Name, string.IsNullOrWhiteSpace(item.Description) ? "-" : item.Description, string.IsNullOrWhiteSpace(item.TemplateName) ? "-" : item.TemplateName, item.StartDate.ToString("d"), item.EndDate.ToString("d"));
                }

                // Archive rows follow all assessment rows and each gets the archive icon; their
                // description and template name are shown as stored.
                foreach (ArchivesRecord item in moAMEngine.GetArchives4Report(loQuery))
                {
                    psIconPath = Path.GetFullPath(".\\repository\\icons\\16\\archive.png");
                    infoTable.AddRow(new Image(moLabels.T_Archive, psIconPath, 16, 16), item.Name, item.Description, item.TemplateName, item.StartDate.ToString("d"), item.EndDate.ToString("d"));
                }
                tiles.AddTile(new Tile(moLabels.T_SubjectsInfo).AddElement(infoTable), 0, 0);
            }

            html.Body.AddElement(tiles).AddElement(new Footer(), false).AddElement(new Hyperlink(moAMEngine.AppHandler.SystemSettings.GetProductURL, new Image("logo", Path.GetFullPath("./repository/images/audit_manager_logo.svg"), 150, 36)));
            // Returns what CreateHTMLFile returns for the given directory and the name
            // "subject_report".
            return (html.CreateHTMLFile(psPath, "subject_report"));
        }
    }
}
