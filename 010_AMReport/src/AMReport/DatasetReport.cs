/*
 * Builds an HTML detail report for one dataset record. A group gets a single table of creation and
 * modification data. Any other dataset gets an information table whose header icon and content
 * label depend on the numeric Type. The result is one tile plus the common footer and product
 * link, written by Html.CreateHTMLFile under the name "dataset_report".
 */
using System;
using System.IO;
using HTMLReport;
using auditDAO.Records;

namespace AMReport
{
    public class DatasetReport : BaseReport
    {
        /// <summary>
        /// The dataset record read by GenerateReport; stored as given by the constructor.
        /// </summary>
        protected DatasetsRecord moDSR;
        public DatasetReport(DatasetsRecord poDataset, AMEngine.Engine poEngine)
        {
            moDSR = poDataset;
            moAMEngine = poEngine;
        }

        /// <summary>
        /// piTargetWidth is not read here.
        /// </summary>
        public override string GenerateReport(string psPath, int piTargetWidth = 0)
        {
            Image image = moDSR.IsGroup
                ? new Image("group_icon", Path.GetFullPath("./repository/icons/24/dataset_group.png"), 24, 24)
                : new Image(moLabels.T_Dataset, Path.GetFullPath("./repository/icons/24/data_structure.png"), 24, 24);

            Html html = new Html();
            html.Head.AddElement(new Stylesheet(Path.GetFullPath("./repository/templates/reports/AMstyles.css")));
            html.Body.AddTitle(string.Format("<0> {0} - {1}", moDSR.Name, moLabels.T_DetailsReport), 1, image.AddAttribute(new StyleAttribute("vertical-align: top")).AddAttribute(new ClassAttribute("headline_icon")));

            TileGrid tiles = new TileGrid();
            tiles.CreateRow();
            Table infoTable = new Table("details");

            if (moDSR.IsGroup)
            {
                infoTable.AdjustColWidth("25px", "135px", "33%", "22%", "22%", "23%");
                // Group rows use the fixed dd.MM.yyyy HH:mm format and show the system label for
                // empty user names.
                infoTable.AddRow("", moLabels.T_CreateDate, moDSR.CreateDate.ToString("dd.MM.yyyy HH:mm"), moLabels.T_CreatedBy, string.IsNullOrEmpty(moDSR.CreatedBy) ? moLabels.T_System : moDSR.CreatedBy, "");
                infoTable.AddRow("", moLabels.T_ModifyDate, moDSR.ModifyDate.ToString("dd.MM.yyyy HH:mm"), moLabels.T_ModifiedBy, string.IsNullOrEmpty(moDSR.ModifiedBy) ? moLabels.T_System : moDSR.ModifiedBy, "");

                tiles.AddTile(new Tile(moLabels.T_GroupInfo).AddElement(infoTable), 0, 0);
            }
            else
            { // not IsGroup
                string textvalue = "";
                Image headerImg = null;

                // Type values 1 to 5 and 7 to 9 each select a label and a 16-pixel icon. Any other
                // value, including 6, leaves the content text empty and the header image null.
                switch (moDSR.Type)
                {
                    case 1:
                        textvalue = moLabels.T_Values;
                        headerImg = new Image(textvalue, Path.GetFullPath("./repository/icons/16/variable.png"), 16, 16);
                        break;
                    case 2:
                        textvalue = moLabels.T_Notes;
                        headerImg = new Image(textvalue, Path.GetFullPath("./repository/icons/16/note_text.png"), 16, 16);
                        break;
                    case 3:
                        textvalue = moLabels.T_AdaptionNodes;
                        headerImg = new Image(textvalue, Path.GetFullPath("./repository/icons/16/keyboard.png"), 16, 16);
                        break;
                    case 4:
                        textvalue = moLabels.T_ExternalReferences;
                        headerImg = new Image(textvalue, Path.GetFullPath("./repository/icons/16/external_reference.png"), 16, 16);
                        break;
                    case 5:
                        textvalue = moLabels.T_Permissions;
                        headerImg = new Image(textvalue, Path.GetFullPath("./repository/icons/16/user_group.png"), 16, 16);
                        break;
                    case 7:
                        textvalue = moLabels.T_AdaptionFlags;
                        headerImg = new Image(textvalue, Path.GetFullPath("./repository/icons/16/eye-remove.png"), 16, 16);
                        break;
                    case 8:
                        textvalue = moLabels.T_RepetitionAnswers;
                        headerImg = new Image(textvalue, Path.GetFullPath("./repository/icons/16/variable-repetition.png"), 16, 16);
                        break;
                    case 9:
                        textvalue = moLabels.T_PredictedEffort;
                        headerImg = new Image(textvalue, Path.GetFullPath("./repository/icons/16/time-prediction.png"), 16, 16);
                        break;
                    default:
                        break;
                }

                // An empty target flag shows the root-element label. Dates here use the culture's
                // short date pattern "d", and CreatedBy and ModifiedBy are shown unchanged even
                // when empty.
                infoTable.AdjustColWidth("25px", "135px", "100%")
                    .AddHeader(headerImg, moLabels.T_Information, moLabels.T_Value)
                    .AddRow("", moLabels.T_Description, string.IsNullOrEmpty(moDSR.Description) ? "-" : moDSR.Description)
                    .AddRow("", moLabels.T_Content, textvalue)
                    .AddRow("", moLabels.T_TargetFlag, string.IsNullOrEmpty(moDSR.Targetflag) ? moLabels.T_RootElement : moDSR.Targetflag)
                    .AddRow("", moLabels.T_Datasource, moDSR.Datasource)
                    .AddRow("", moLabels.T_Elements, moDSR.ElementCount.ToString())
                    .AddRow("", moLabels.T_CreatedBy, moDSR.CreatedBy)
                    .AddRow("", moLabels.T_CreateDate, moDSR.CreateDate.ToString("d"))
                    .AddRow("", moLabels.T_ModifiedBy, moDSR.ModifiedBy)
                    .AddRow("", moLabels.T_ModifyDate, moDSR.ModifyDate.ToString("d"));

                // The only tile, placed in the single row created before the branch.
                tiles.AddTile(new Tile(moLabels.T_DataSetInfo).AddElement(infoTable), 0, 0);
            }

            html.Body.AddElement(tiles).AddElement(new Footer(), false).AddElement(new Hyperlink(moAMEngine.AppHandler.SystemSettings.GetProductURL, new Image("logo", Path.GetFullPath("./repository/images/audit_manager_logo.svg"), 150, 36)));
            // Returns what CreateHTMLFile returns for the given directory and the name
            // "dataset_report".
            return (html.CreateHTMLFile(psPath, "dataset_report"));
        }
    }
}
