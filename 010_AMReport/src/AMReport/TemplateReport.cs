/*
 * Builds an HTML detail report for one template in three tiles: name and vendor, the assessments
 * based on it with their variable counts, and the users the engine reports as licensed for it.
 * Assessments come from a query on the template's ID; users come from GetLicensedTemplateUsers.
 * One variable, templateInfos, holds all three tables in turn, and each table is added to its tile
 * before the next one replaces it.
 */
using System.IO;
using PritaNex;
using auditDAO.Queries;
using auditDAO.Records;
using HTMLReport;


namespace AMReport
{
    public class TemplateReport : BaseReport
    {
        /// <summary>
        /// The template record read by GenerateReport; stored as given by the constructor.
        /// </summary>
        protected TemplatesRecord loTR;

        public TemplateReport(TemplatesRecord poTR, AMEngine.Engine poEngine)
        {
            loTR = poTR;
            moAMEngine = poEngine;
        }

        /// <summary>
        /// psIconPath is shared by the assessment rows and then the user rows; piTargetWidth is not
        /// read.
        /// </summary>
        public override string GenerateReport(string psPath, int piTargetWidth = 0)
        {
            string psIconPath = "";

            // Local reference to the same label source as the inherited moLabels; both are used
            // below.
            PritaNex.LanguageHandler.C_AllText.C_AllLabels loLabels = PritaNex.Handler.LanguageHandler.AllText.Labels;

            Html html = new Html();

            html.Head.AddElement(new Stylesheet(Path.GetFullPath("./repository/templates/reports/AMstyles.css")));
            html.Body.AddTitle(string.Format("<0> {0} - {1}", loTR.Name, loLabels.T_DetailsReport), 1, new Image("user_icon", Path.GetFullPath("./repository/icons/24/template.png"), 24, 24).AddAttribute(new StyleAttribute("vertical-align: top")).AddAttribute(new ClassAttribute("headline_icon")));
            TileGrid tiles = new TileGrid();
            // Three rows, one for each tile at indexes 0, 1 and 2.
            tiles.CreateRow().CreateRow().CreateRow();
            Table templateInfos = new Table("template_infos");
            templateInfos.AdjustColWidth("135px", "100%").AddHeader(moLabels.T_Information, moLabels.T_Value);
            templateInfos.AddRow(moLabels.T_Name, loTR.Name);
            templateInfos.AddRow(moLabels.T_Vendor, loTR.BindingVendor);
            // The tile title is a literal rather than a label.
            tiles.AddTile(new Tile("Vorlageninformationen").AddElement(templateInfos), 0, 0);

            // Seven widths cover the icon column and six value columns. The count columns follow
            // the header order Unassigned, UserAssigned, OptionalAssigned, ImportAssigned, and
            // each row fills them in that same order.
            templateInfos = new Table("template_assessments").AdjustColWidth("25px", "32%", "32%", "10%", "10%", "10%", "10%");
            templateInfos.AddHeader(new Image(moLabels.T_Assessment, Path.GetFullPath("./repository/icons/16/assessment.png"), 16, 16), moLabels.T_Assessment, loLabels.T_Description, loLabels.T_Unassigned, loLabels.T_UserAssigned, loLabels.T_OptionalAssigned, loLabels.T_ImportAssigned);

            Query loQuery = new Query();
            // One OR condition matching column id_vorlage to the template's ID.
            loQuery.OrConditions.Add(new WhereCondition("id_vorlage", ConditionOperators.Equal, loTR.ID));

            foreach (AssessmentsRecord item in moAMEngine.DAOReadAssessments(loQuery))
            {
                // A state without a case here keeps the icon path of the previous row, or the
                // empty start value for the first row.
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

                templateInfos.AddRow(new Image("icon", psIconPath, 16, 16), item.Name, string.IsNullOrWhiteSpace(item.Description) ? "-" : item.Description, item.ActiveVariablesUnassigned, item.ActiveVariablesUserAssigned, item.ActiveVariablesOptionalAssigned, item.ActiveVariablesImportAssigned);
            }

            tiles.AddTile(new Tile(loLabels.T_Assessments).AddElement(templateInfos), 1, 0);

            // One user icon path is used for every row of the users table.
            psIconPath = Path.GetFullPath(".\\repository\\icons\\16\\user.png");

            System.Collections.Generic.List<UsersRecord> userList = moAMEngine.GetLicensedTemplateUsers(loTR);

            // The list is read directly, so it must not be null. When it is empty, a one-column
            // table carries the informational message instead of names.
            if (userList.Count == 0)
            {
                templateInfos = new Table("template_users").AdjustColWidth("25px", "100%").AddHeader("", loLabels.T_Description);
                templateInfos.AddRow(new Image(moLabels.T_User, psIconPath, 16, 16), PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoLicensedUsersFound);
            }
            else
            {
                templateInfos = new Table("template_users").AdjustColWidth("25px", "32%", "68%").AddHeader("", loLabels.T_Name, loLabels.T_WinLogin);

                foreach (var item in userList)
                {
                    templateInfos.AddRow(new Image(moLabels.T_User, psIconPath, 16, 16), item.Name, item.WinLogin);
                }
            }
            tiles.AddTile(new Tile(loLabels.T_LicensedUsers).AddElement(templateInfos), 2, 0);

            html.Body.AddElement(tiles).AddElement(new Footer(), false).AddElement(new Hyperlink(moAMEngine.AppHandler.SystemSettings.GetProductURL, new Image("logo", Path.GetFullPath("./repository/images/audit_manager_logo.svg"), 150, 36)));
            // Returns what CreateHTMLFile returns for the given directory and the name
            // "templatereport".
            return (html.CreateHTMLFile(psPath, "templatereport"));
        }
    }
}
