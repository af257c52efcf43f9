/*
 * Builds an HTML detail report for one archive record and writes it under the given path. A group
 * archive gets only a table of creation and modification data. A single archive gets tables for
 * the assessment period and counts, the template, subject, variable counts, per-user figures and
 * editor version, plus a second tile listing the archive's extra files. For each listed file, an
 * icon PNG is written to the application temp directory through SaveExtImageFile and then
 * referenced by the file table. Label texts come from the moLabels inherited from BaseReport. The
 * engine passed to the constructor supplies the file list, the temp directory and the product
 * link.
 */
using PritaNex;
using AMEngine.Helper;
using auditDAO.Queries;
using auditDAO.Records;
using HTMLReport;
using System;
using System.Collections.Generic;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;

namespace AMReport
{
    public class ArchiveReport : BaseReport
    {
        /// <summary>
        /// The archive record whose fields fill the tables; set by the constructor and read by
        /// GenerateReport.
        /// </summary>
        protected ArchivesRecord moArR;

        /// <summary>
        /// Both arguments are stored as given; GenerateReport reads both, so neither may be null by
        /// the time it runs.
        /// </summary>
        public ArchiveReport(ArchivesRecord poArR, AMEngine.Engine poEngine)
        {
            moArR = poArR;
            moAMEngine = poEngine;
        }

        /// <summary>
        /// Returns whatever Html.CreateHTMLFile returns for the name "archive_report" in psPath;
        /// piTargetWidth is not read here.
        /// </summary>
        public override string GenerateReport(string psPath, int piTargetWidth = 0)
        {
            // Groups get the dataset-group icon with the fixed name group_icon; single archives
            // get the archive icon named with the localized archive label.
            Image image = moArR.IsGroup
                ? new Image("group_icon", Path.GetFullPath("./repository/icons/24/dataset_group.png"), 24, 24)
                : new Image(moLabels.T_Archive, Path.GetFullPath("./repository/icons/24/archive.png"), 24, 24);

            Html html = new Html();
            html.Head.AddElement(new Stylesheet(Path.GetFullPath("./repository/templates/reports/AMstyles.css")));
            html.Body.AddTitle("<0> " + $"{moArR.Name} " , 1, image.AddAttribute(new StyleAttribute("vertical-align: top")).AddAttribute(new ClassAttribute("headline_icon")));

            TileGrid tiles = new TileGrid();

            Table infoTable = new Table("details");

            if (moArR.IsGroup)
            {
                // Six widths match the six cells per row: an empty icon column, two label/value
                // pairs for date and user, and a blank filler cell. An empty or null user name is
                // shown as the localized system label.
                infoTable.AdjustColWidth("25px", "135px", "33%", "22%", "22%", "23%")
                    .AddRow("", moLabels.T_CreateDate, moArR.CreateDate.ToString("dd.MM.yyyy HH:mm"), moLabels.T_CreatedBy, string.IsNullOrEmpty(moArR.CreatedBy) ? moLabels.T_System : moArR.CreatedBy, "")
                    .AddRow("", moLabels.T_LastModified, moArR.ModifyDate.ToString("dd.MM.yyyy HH:mm"), moLabels.T_ModifiedBy, string.IsNullOrEmpty(moArR.ModifiedBy) ? moLabels.T_System : moArR.ModifiedBy, "");

                tiles.CreateRow();
                tiles.AddTile(new Tile(moLabels.T_GroupInfo).AddElement(infoTable), 0, 0);
            }
            else
            {
                // TemplateVersion is printed with commas replaced by points, so a culture that
                // writes 1,5 still shows 1.5. The trailing AddRow("") adds a blank spacer row, as
                // at the end of the other tables.
                infoTable.AdjustColWidth("25px", "25%", "25%", "25%", "25%")
                    .AddHeader(new Image("icon", Path.GetFullPath("./repository/icons/16/template.png"), 16, 16), moLabels.T_Template, moLabels.T_Identity, moLabels.T_Version)
                    .AddRow(" ", moArR.TemplateName, moArR.TemplateIdentity, moArR.TemplateVersion.ToString().Replace(",", "."), "")
                    .AddRow("");

                Table userTable = new Table("user");
                // UserInfos is a '|'-separated list of users, each a ';'-separated record of name,
                // login, question count and hours; every record needs at least these four fields
                // for the indexing below.
                if (moArR.UserInfos != null && moArR.UserInfos.Length > 0)
                {
                    userTable.AdjustColWidth("25px", "25%", "25%", "25%", "25%")
                        .AddHeader(new Image("icon", Path.GetFullPath("./repository/icons/16/user.png"), 16, 16), moLabels.T_User, moLabels.T_WinLogin, moLabels.T_Questions, moLabels.T_Hours);

                    string[] saUserInfos = moArR.UserInfos.Split('|');
                    if (saUserInfos != null)
                    {
                        foreach (string lsUser in saUserInfos)
                        {
                            string[] saUserInfo = lsUser.Split(';');
                            // Hours of exactly "0" are shown as "-". Other hours and the question
                            // count go through Convert under the current culture, so under a comma
                            // culture "a;b;12;7,5" yields 12 and 7.5.
                            userTable.AddRow(" ", saUserInfo[0], saUserInfo[1], Convert.ToInt32(saUserInfo[2]), saUserInfo[3] == "0" ? "-" : Convert.ToDouble(saUserInfo[3]));
                        }
                    }
                }
                else
                {
                    // Without user data, only a two-column note row is shown, using the
                    // T_ArchivConverted16 text.
                    userTable.AdjustColWidth("25px", "25%", "75%")
                        .AddHeader(new Image("icon", Path.GetFullPath("./repository/icons/16/user.png"), 16, 16), moLabels.T_User, moLabels.T_Info)
                        .AddRow(" ", "-", moLabels.T_ArchivConverted16);
                }

                userTable.AddRow("");

                Table valueTable = new Table("values");
                valueTable.AdjustColWidth("25px", "20%", "20%", "20%", "20%")
                    .AddHeader(new Image("icon", Path.GetFullPath("./repository/icons/16/variable.png"), 16, 16), moLabels.T_Questions, moLabels.T_UserAssigned, moLabels.T_ImportAssigned, moLabels.T_OptionalAssigned, moLabels.T_Unassigned)
                    .AddRow(" ", moArR.ActiveVariablesTotal.ToString(), moArR.ActiveVariablesUserAssigned.ToString(), moArR.ActiveVariablesImportAssigned.ToString(), moArR.ActiveVariablesOptional.ToString(), moArR.ActiveVariablesUnassigned.ToString())
                    .AddRow("");

                Table subjectTable = new Table("subject");
                subjectTable.AdjustColWidth("25px", "100%")
                    .AddHeader(new Image("icon", Path.GetFullPath("./repository/icons/16/subject.png"), 16, 16), moLabels.T_Subject)
                    .AddRow(" ", moArR.Subject)
                    .AddRow("");

                Table editorTable = new Table("editor");
                editorTable.AdjustColWidth("25px", "100%")
                    .AddHeader(new Image("icon", Path.GetFullPath("./repository/icons/16/auditEditor.png"), 16, 16), moLabels.T_DORVITEC_AE)
                    .AddRow(" ", moArR.EditorVersion)
                    .AddRow("");

                // The period row uses the literal label "Zeitraum" rather than a moLabels entry.
                Table assessmentTable = new Table("assessment");
                assessmentTable.AdjustColWidth("25px", "135px", "33%", "22%", "22%", "23%")
                    .AddHeader(new Image("icon", Path.GetFullPath("./repository/icons/16/assessment.png"), 16, 16), moLabels.T_Assessment, "", "", "")
                    .AddRow("", "Zeitraum", $"{moArR.StartDate.ToString("dd.MM.yyyy")} - {moArR.EndDate.ToString("dd.MM.yyyy")}")
                    .AddRow("", moLabels.T_CreateDate, moArR.CreateDate.ToString("dd.MM.yyyy HH:mm"), moLabels.T_CreatedBy, string.IsNullOrEmpty(moArR.CreatedBy) ? moLabels.T_System : moArR.CreatedBy, "")
                    .AddRow("", moLabels.T_LastModified, moArR.ModifyDate.ToString("dd.MM.yyyy HH:mm"), moLabels.T_ModifiedBy, string.IsNullOrEmpty(moArR.ModifiedBy) ? moLabels.T_System : moArR.ModifiedBy, "")
                    .AddRow("", moLabels.T_Notes, moArR.ActiveNotesCount)
                    .AddRow("", moLabels.T_ExternalReferences, moArR.ActiveReferencesCount)
                    .AddRow("", moLabels.T_AdaptionNodes, moArR.ActiveAdaptionNodesCount)
                    .AddRow("", moLabels.T_AdaptionFlags, moArR.ActiveAdaptionFlagsCount)
                    .AddRow("");

                Table fileTable = new Table("files");

                // The engine returns the file names as one string: the part before '|' is
                // internal, the part after is external, and each part is ';'-separated. Two parts
                // fill both lists, one part fills only the internal list, and any other count
                // leaves both empty, so the table then holds only its header.
                string[] saFiles = moAMEngine.GetAdditionalArchiveFiles(moArR.ID).Split('|');
                if (saFiles != null)
                {
                    List<string> laInternalFiles = new List<string>();
                    List<string> laExternalFiles = new List<string>();

                    if (saFiles.Count() == 2)
                    {
                        foreach (var item in saFiles[0].Split(';'))
                        {
                            laInternalFiles.Add(item);
                        }

                        foreach (var item in saFiles[1].Split(';'))
                        {
                            laExternalFiles.Add(item);
                        }
                    }
                    else if (saFiles.Count() == 1)
                    {
                        foreach (var item in saFiles[0].Split(';'))
                        {
                            laInternalFiles.Add(item);
                        }
                    }

                    fileTable.AdjustColWidth("25px", "50%", "50%").AddHeader("", moLabels.T_Name, moLabels.T_Type, "");

                    foreach (string internalFileName in laInternalFiles)
                    {
                        // Empty internal names, such as those produced by a trailing ';', are
                        // skipped.
                        if (!string.IsNullOrEmpty(internalFileName))
                        {
                            string lsCleanFilename;
                            // Internal files are listed under the archive name, first passed
                            // through CleanInvalidFilenameChars('_'). With an underscore,
                            // everything from the first underscore on is appended, so
                            // "7_protocol.pdf" in archive "Audit" becomes "Audit_protocol.pdf".
                            // Without one, only the extension is kept, so "7.pdf" becomes
                            // "Audit.pdf".
                            if (internalFileName.IndexOf("_") > -1)
                            {
                                lsCleanFilename = moArR.Name.CleanInvalidFilenameChars('_') + internalFileName.Substring(internalFileName.IndexOf("_"));
                            }
                            else
                            {
                                lsCleanFilename = moArR.Name.CleanInvalidFilenameChars('_') + Path.GetExtension(internalFileName);
                            }
                            // The icon file is named after the extension alone, for example
                            // ".pdf.png" in the temp directory, so all files with the same
                            // extension share one icon file and rewrite it.
                            var fileName = Path.Combine(moAMEngine.AppHandler.SystemSettings.ResolvedApplicationTempDir, Path.GetExtension(lsCleanFilename) + ".png");
                            SaveExtImageFile(fileName, Path.GetExtension(lsCleanFilename));

                            // Internal files carry the system label in the type column; external
                            // files carry the user label.
                            fileTable.AddRow(new Image("icon", fileName, 16, 16), lsCleanFilename, moLabels.T_System);
                        }
                    }

                    // External names are shown as stored, without the renaming applied to internal
                    // files.
                    foreach (string externalFileName in laExternalFiles)
                    {
                        var fileName = Path.Combine(moAMEngine.AppHandler.SystemSettings.ResolvedApplicationTempDir, Path.GetExtension(externalFileName) + ".png");
                        SaveExtImageFile(fileName, Path.GetExtension(externalFileName));

                        fileTable.AddRow(new Image("icon", fileName, 16, 16), externalFileName, moLabels.T_User);
                    }
                }

                // Two rows: the archive info tile goes in row 0 and the file tile in row 1.
                tiles.CreateRow().CreateRow();
                // The order of the AddElement calls sets the display order inside the tile,
                // starting with the assessment table.
                tiles.AddTile(new Tile(moLabels.T_ArchiveInfo).AddElement(assessmentTable).AddElement(infoTable).AddElement(subjectTable).AddElement(valueTable).AddElement(userTable).AddElement(editorTable), 0, 0);
                tiles.AddTile(new Tile(moLabels.T_ContainedFiles).AddElement(fileTable), 1, 0);
            }
            html.Body.AddElement(tiles).AddElement(new Footer(), false).AddElement(new Hyperlink(moAMEngine.AppHandler.SystemSettings.GetProductURL, new Image("logo", Path.GetFullPath("./repository/images/audit_manager_logo.svg"), 150, 36)));
            return (html.CreateHTMLFile(psPath, "archive_report"));
        }

        /// <summary>
        /// Writes a PNG icon for a file extension to lsFQFile2Save. It uses the icon that
        /// getIconFromReg.GetIcon returns for the extension, or, when that is null, the engine icon
        /// handler's "file_unknown" image at 16x16. File.Create replaces any existing file of that
        /// name.
        /// </summary>
        private void SaveExtImageFile(string lsFQFile2Save, string lsExtension)
        {
            System.Drawing.Image image = null;
            System.Drawing.Icon icon = getIconFromReg.GetIcon(lsExtension, false);
            if (icon != null)
            {
                image = icon.ToBitmap();
            }

            if (image == null)
            {
                image = moAMEngine.AppHandler.IconHandler.GetImage("file_unknown", IconHandler.ImageSizes.Size16x16);
            }
            // Through a managed stream: under Mono, GDI+ (libgdiplus) opens no backslash path itself.
            using (FileStream loFile = File.Create(lsFQFile2Save))
                image.Save(loFile, ImageFormat.Png);
        }
    }
}
