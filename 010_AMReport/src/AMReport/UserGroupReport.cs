/*
 * Builds an HTML detail report for one user group. The page has a title with the group's name and
 * a two-row tile grid: one tile lists the group's members and the other lists the assessments
 * assigned to the group. A footer and a logo link follow. The constructor stores the group record
 * and the engine. GenerateReport reads link records through the engine, resolves each link to its
 * full user or assessment record, and writes the page through CreateHTMLFile.
 */
using auditDAO.Records;

namespace AMReport
{
	public class UserGroupReport : BaseReport
	{
		/// <summary>
		/// The group whose ID drives both link queries and whose Name appears in the title.
		/// </summary>
		protected UsergroupsRecord loUGR;
		public UserGroupReport(UsergroupsRecord poUGR, AMEngine.Engine poEngine) : base()
		{
			loUGR = poUGR;
			moAMEngine = poEngine;
		}

		public override string GenerateReport(string psPath, int piTargetWidth = 0)
		{
			HTMLReport.Html loHtml = new();
			loHtml.Head.AddElement(new HTMLReport.Stylesheet(Path.GetFullPath("./repository/templates/reports/AMstyles.css")));

			
			loHtml.Body.AddTitle("<0> " + loUGR.Name + " - " + moLabels.T_DetailsReport, 1, new HTMLReport.Image(moLabels.T_Usergroup, Path.GetFullPath("./repository/icons/24/user_group.png"), 24, 24)
				.AddAttribute(new HTMLReport.StyleAttribute("vertical-align: top"))
				.AddAttribute(new HTMLReport.ClassAttribute("headline_icon")));
			// Two rows are created up front because the member tile is placed at index 0 and the
			// assessment tile at index 1.
			HTMLReport.TileGrid loTileGrid = new HTMLReport.TileGrid()
				.CreateRow()
				.CreateRow();

			HTMLReport.Table loTable = new HTMLReport.Table("usergroup");
			loTable.AdjustColWidth(["25px", "33%", "33%", "33%"])
				.AddHeader(
				new HTMLReport.Image(moLabels.T_User, Path.GetFullPath("./repository/icons/16/user.png"), 16, 16),
				moLabels.T_User,
				moLabels.T_WinLogin,
				moLabels.T_LastLogin
				);
			// Links whose user no longer resolves are skipped rather than shown as empty rows. The
			// first column stays blank because only the header carries an icon.
			foreach (UsergroupUserRecord loRec in moAMEngine.DAOReadUsergroupUsers(loUGR.ID))
			{
				UsersRecord? loUR = moAMEngine.DAOReadUser(loRec.idUser);
				if(loUR != null)
				loTable.AddRow (
					"",
					loUR.Name,
					loUR.WinLogin,
					loUR.LastLogin.ToString("dd.MM.yyyy HH:mm")
					);
			}
			HTMLReport.Table loTable2 = new HTMLReport.Table("assessments")
				.AdjustColWidth(["25px", "33%", "33%", "33%"])
				.AddHeader(
				new HTMLReport.Image(moLabels.T_Assessment, Path.GetFullPath("./repository/icons/16/assessment.png"), 16, 16),
				moLabels.T_Assessment, 
				moLabels.T_Description, 
				moLabels.T_Template
				);
			foreach (AssessmentUsergroupRecord loRec in moAMEngine.DAOReadUsergroupAssessments(loUGR.ID))
			{
				AssessmentsRecord? loAsses = moAMEngine.DAOReadAssessmentById(loRec.idAssessment);
				if (loAsses != null)
				{
                    string lsIcon = "";
                    // States other than the three listed leave the icon path empty.
                    switch (loAsses.State)
                    {
                        case AssessmentsRecord.AssessmentState.Stopped:
                            lsIcon = Path.GetFullPath("./repository/icons/16/assessment_deactivated.png");
                            break;
                        case AssessmentsRecord.AssessmentState.Activated:
                            lsIcon = Path.GetFullPath("./repository/icons/16/assessment_activated.png");
                            break;
                        case AssessmentsRecord.AssessmentState.Completed:
                            lsIcon = Path.GetFullPath("./repository/icons/16/assessment_locked.png");
                            break;
                    }

				// Blank or whitespace-only description and template values are shown as a dash.
				loTable2.AddRow (
					new HTMLReport.Image(moLabels.T_Assessment, lsIcon, 16, 16),
					loAsses.Name,
					String.IsNullOrWhiteSpace(loAsses.Description) ? "-" : loAsses.Description,
					String.IsNullOrWhiteSpace(loAsses.TemplateName) ? "-" : loAsses.TemplateName
					);
				}
			}

			loTileGrid.AddTile(new HTMLReport.Tile(moLabels.T_UsergroupInfo).AddElement(loTable), 0, 0)
				.AddTile(new HTMLReport.Tile(moLabels.T_Assessments).AddElement(loTable2), 1, 0);

			loHtml.Body.AddElement(loTileGrid)
			.AddElement(new HTMLReport.Footer(), false)
			.AddElement(new HTMLReport.Hyperlink(moAMEngine.AppHandler.SystemSettings.GetProductURL, new HTMLReport.Image("logo", Path.GetFullPath("./repository/images/audit_manager_logo.svg"), 150, 36)));

			return loHtml.CreateHTMLFile(psPath, "usergroupreport");
		}
	}
}
