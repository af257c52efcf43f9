/*
 * Provides the grid page that lists installed templates and installs templates from container
 * files or uninstalls them, on top of the generic record grid controller. SetupControls builds the
 * columns, tagging data columns with record fields, then loads rows through ReloadTemplatesData
 * and GetAllRecords. UpdateGridRowByRecord fills each row's cells from those tags.
 * InstallTemplateFromFile opens and validates each container, checks the vendor license bindings,
 * and installs or replaces the template. Install and uninstall both refuse to touch a template
 * that still has assessments that are not completed; GetTemplateAssessments supplies that count.
 * The folder last used for installing is remembered across sessions under the "TemplatesFolder"
 * setting.
 */
#region

using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using AEZip;
using PritaNex;
using static PritaNex.IconHandler;
using RenviVik;
using auditDAO.Queries;
using auditDAO.Records;
using AuditHandler;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.SuperGrid;
using DevComponents.DotNetBar.SuperGrid.Style;
using DevComponents.Editors;
using DevComponents.Editors.DateTimeAdv;
using NLog;
using static System.Enum;
using Cursor = System.Windows.Forms.Cursor;
using Logger = NLog.Logger;
using Control = System.Windows.Forms.Control;

#endregion

namespace RenvaTix.GUIControllers
{
    using static PritaNex.Handler;
    public class GridTemplateController : GridRecordController<TemplatesRecord>
    {
        /// <summary>
        ///     MyClassBuilder recommended Logger instance member name: _Logger
        /// </summary>
        /// <remarks>
        ///     General Init: https://github.com/NLog/NLog/wiki/Tutorial
        ///     Detailed Configuration: https://github.com/NLog/NLog/wiki/Configuration-file
        ///     Layout Renderers (e.a. ${date}): https://github.com/NLog/NLog/wiki/Layout-Renderers
        ///     Targets (e.a. Console,File): https://nlog-project.org/config/?tab=targets
        /// </remarks>
        protected override Logger moLogger => _Logger;

        /// <summary>
        /// Directory the open-file dialog starts in; read from the "TemplatesFolder" setting in the
        /// constructor and written back after each successful dialog.
        /// </summary>
        private string
            msTemplatesFolder = "";

        //Get instance of the Logger for logging
        private readonly Logger _Logger = LogManager.GetCurrentClassLogger();
        
        /// <summary>
        /// Restores the last templates folder, falling back to the application's resolved download
        /// directory when no value was stored.
        /// </summary>
        public GridTemplateController(AMEngine.Engine poAMEngine, SuperGridControl poGrid, frmMain poFrmMain) : base(
            poAMEngine, poGrid, poFrmMain)
        {
            Logging.TraceEnterMethods(this);

            msTemplatesFolder = moAMEngine.AppHandler.DynamicSettings.RestoreStringValue("TemplatesFolder",
                moAMEngine.AppHandler.SystemSettings.ResolvedApplicationDownloadDir);

            Logging.TraceLeaveMethods(this);
        }

        public override Image GetEntityImage(ImageSizes Size)
        {
            return moAMEngine.AppHandler.IconHandler.GetImage("template", Size);
        }

        public override string GetEntityName()
        {
            return LanguageHandler.AllText.Labels.T_Template;
        }

        /// <summary>
        /// Every template reports the same OK status text, whatever the record holds.
        /// </summary>
        protected override string GetStatusText(TemplatesRecord poRecord)
        {
            return LanguageHandler.AllText.Labels.T_OK;
        }

        /// <summary>
        /// Matches GetStatusText: every record gets the same 16x16 OK icon.
        /// </summary>
        protected override Image GetStatusImage(TemplatesRecord poRecord)
        {
            return moAMEngine.AppHandler.IconHandler.GetImage("ok", ImageSizes.Size16x16);
        }

        /// <summary>
        /// Rebuilds the grid from scratch, clearing rows before columns so no row refers to a
        /// removed column. Each data column's Tag holds the FieldInfo of a TemplatesRecord field,
        /// which UpdateGridRowByRecord reads by reflection. A column without a Tag is filled as a
        /// virtual column by name. Rows are loaded only after all columns exist, so each cell index
        /// lines up with its column.
        /// </summary>
        protected override void SetupControls()
        {
            Logging.TraceEnterMethods(this);

            moGrid.PrimaryGrid.Rows.Clear();
            moGrid.PrimaryGrid.Columns.Clear();

            GridColumn oCol;

            #region Type

            // Virtual column with no Tag: it shows only the template icon as info image, and
            // UpdateGridRowByRecord finds it by comparing the column name with T_Type.
            moGrid.PrimaryGrid.Columns.Add(oCol =
                new GridColumn(LanguageHandler.AllText.Labels.T_Type) {Width = 20, AllowSelection = false}
            );
            oCol.AllowEdit = false;
            oCol.InfoImageAlignment = Alignment.MiddleCenter;
            oCol.InfoImage = moAMEngine.AppHandler.IconHandler.GetImage("template", ImageSizes.Size16x16);

            #endregion

            #region Name

            // GetField finds only public fields. If "Name" were not a public field, the Tag would
            // be null and the column would be treated as a virtual column, left empty.
            moGrid.PrimaryGrid.Columns.Add(oCol =
                new GridColumn(LanguageHandler.AllText.Labels.T_Name) {Tag = typeof(TemplatesRecord).GetField("Name"), Width = 230}
            );
            oCol.AllowEdit = false;
            oCol.DataType = typeof(string);
            oCol.EditorType = typeof(GridTextBoxXEditControl);

            #endregion

            #region Description

            moGrid.PrimaryGrid.Columns.Add(oCol =
                new GridColumn(LanguageHandler.AllText.Labels.T_Description)
                {
                    Tag = typeof(TemplatesRecord).GetField("Description"),
                    Width = 385
                }
            );
            oCol.AllowEdit = false;
            oCol.DataType = typeof(string);
            oCol.EditorType = typeof(GridTextBoxXEditControl);

            #endregion

            #region Identity

            // Identity is typed as double for the column; UpdateGridRowByRecord writes the raw
            // field value into the cell unchanged.
            moGrid.PrimaryGrid.Columns.Add(oCol =
                new GridColumn(LanguageHandler.AllText.Labels.T_Identity)
                {
                    Tag = typeof(TemplatesRecord).GetField("Identity")
                }
            );
            oCol.AllowEdit = false;
            oCol.DataType = typeof(double);
            oCol.EditorType = typeof(GridTextBoxXEditControl);

            #endregion

            #region Version

            // Typed as double, but UpdateGridRowByRecord writes a formatted string into these
            // cells instead of the raw value.
            moGrid.PrimaryGrid.Columns.Add(oCol =
                new GridColumn(LanguageHandler.AllText.Labels.T_Version)
                {
                    Tag = typeof(TemplatesRecord).GetField("Version")
                }
            );
            oCol.AllowEdit = false;
            oCol.DataType = typeof(double);
            oCol.EditorType = typeof(GridTextBoxXEditControl);

            #endregion

            #region ModifyDate

            // Date columns use a date-time render control with a fixed "dd.MM.yyyy HH:mm" pattern,
            // so a value shows as day.month.year hour:minute whatever the current culture.
            moGrid.PrimaryGrid.Columns.Add(oCol =
                new GridColumn(LanguageHandler.AllText.Labels.T_ModifyDate)
                {
                    Tag = typeof(TemplatesRecord).GetField("ModifyDate"), Width = 80
                }
            );
            oCol.AllowEdit = false;
            oCol.DataType = typeof(DateTime);
            oCol.EditorType = typeof(GridDateTimeInputEditControl);
            oCol.RenderType = typeof(GridDateTimeInputEditControl);
            ((DateTimeInput) oCol.RenderControl).CustomFormat = "dd.MM.yyyy HH:mm";
            ((DateTimeInput) oCol.RenderControl).Format = eDateTimePickerFormat.Custom;

            #endregion

            #region CreateDate

            moGrid.PrimaryGrid.Columns.Add(oCol =
                new GridColumn(LanguageHandler.AllText.Labels.T_CreateDate)
                {
                    Tag = typeof(TemplatesRecord).GetField("CreateDate"), Width = 80
                }
            );
            oCol.AllowEdit = false;
            oCol.DataType = typeof(DateTime);
            oCol.EditorType = typeof(GridDateTimeInputEditControl);
            oCol.RenderType = typeof(GridDateTimeInputEditControl);
            ((DateTimeInput) oCol.RenderControl).CustomFormat = "dd.MM.yyyy HH:mm";
            ((DateTimeInput) oCol.RenderControl).Format = eDateTimePickerFormat.Custom;

            #endregion

            // Rows may be resized and the header row is shown for the columns built above.
            moGrid.PrimaryGrid.AllowRowResize = true;
            moGrid.PrimaryGrid.ShowColumnHeader = true;

            // Loads the records now that the column tags exist and restores any previous
            // selection.
            ReloadTemplatesData();

            // Marks the restored active row as selected so selection-driven actions see it.
            if (moGrid.ActiveRow != null)
            {
                moGrid.ActiveRow.IsSelected = true;
            }

            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Sorts by Name, then Identity, then Version. Two records both named "A" with equal
        /// Identity and versions 2 and 1 therefore list version 1 first.
        /// </summary>
        protected override List<TemplatesRecord> GetAllRecords()
        {
            Logging.TraceEnterMethods(this);

            var oList = moAMEngine.DAOReadAllTemplates()
                .OrderBy(loTR => loTR.Name)
                .ThenBy(loTR => loTR.Identity)
                .ThenBy(loTR => loTR.Version)
                .ToList();

            Logging.TraceLeaveMethods(this);
            return oList;
        }

        /// <summary>
        /// Walks the columns in order, with lnI as the matching cell index, and fills cell lnI from
        /// column lnI. The cell and column orders must stay aligned for values to land in the right
        /// place.
        /// </summary>
        protected override void UpdateGridRowByRecord(GridRow poRow)
        {
            Logging.TraceEnterMethods(this);

            var oRec = (TemplatesRecord) poRow.Tag;
            // An empty list of licensed users makes the Name cell show the name wrapped in
            // asterisks, e.g. "Audit" becomes "*Audit*".
            var oLicensedForUsers = moAMEngine.GetLicensedTemplateUsers(oRec);

            var lnI = 0;
            foreach (GridColumn setName in moGrid.PrimaryGrid.Columns)
            {
                if (setName.Tag != null)
                {
                    var loFI = (FieldInfo) setName.Tag;
                    // Only fields whose declaring type is exactly the record's runtime type are
                    // copied; fields declared on another type leave the cell unchanged.
                    if (oRec.GetType().Equals(loFI.DeclaringType))
                    {
                        if (loFI.Name.ToUpper() == "VERSION")
                        {
                            // The "#,###.0" format uses the current culture, and every comma is
                            // then turned into a dot. In a comma-decimal culture 2 formats as
                            // "2,0" and shows as "2.0", while 1234.5 becomes "1.234,5" and then
                            // "1.234.5". Values below 1 lose the leading digit, so 0.5 shows as
                            // ".5".
                            poRow.Cells[lnI].Value = Convert.ToDouble(loFI.GetValue(oRec)).ToString("#,###.0").Replace(",", ".");
                        }
                        else if (loFI.Name.ToUpper() == "NAME")
                        {
                            if (oLicensedForUsers.Count == 0)
                            {
                                poRow.Cells[lnI].Value = "*" + loFI.GetValue(oRec) + "*"; 
                            }
                            else
                            {
                                poRow.Cells[lnI].Value = loFI.GetValue(oRec);
                            }
                        }
                        else
                        {
                            poRow.Cells[lnI].Value = loFI.GetValue(oRec);
                        }
                    }
                }
                else // the virtual columns are filled specially
                {
                    // Virtual columns are identified by their name against the localized labels;
                    // null names and labels both compare as empty strings.
                    if ((setName.Name ?? "") == (LanguageHandler.AllText.Labels.T_Status ?? ""))
                    {
                        poRow.Cells[lnI].InfoText = GetStatusText(oRec);
                        poRow.Cells[lnI].InfoImage = GetStatusImage(oRec);
                    }
                    else if ((setName.Name ?? "") == (LanguageHandler.AllText.Labels.T_Type ?? ""))
                    {
                        poRow.Cells[lnI].InfoText = GetEntityName();
                    }
                }

                lnI = lnI + 1;
            }

            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Intentionally empty: this grid changes no context-menu states when rows change.
        /// </summary>
        protected override void UpdateContextMenuStates()
        {
        }

        #region Utility Methods

        /// <summary>
        /// Remembers the ID of the active row, or Guid.Empty when there is none, reloads all rows,
        /// then reselects that ID. Assessment auto-refresh on the main form is suspended for the
        /// reload and resumed afterwards.
        /// </summary>
        public void ReloadTemplatesData()
        {
            Logging.TraceEnterMethods(this);

            moFrmMain.SuspendAssessmentsAutoRefresh();
            var oID = Guid.Empty;
            if (moGrid.ActiveRow != null)
            {
                oID = ((TemplatesRecord) moGrid.ActiveRow.Tag).ID;
            }

            AddGridRows(GetAllRecords());
            SetSelectedRowByRecordID(oID);
            moFrmMain.ResumeAssessmentsAutoRefresh();

            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Installs each template container from the given file list. When the list is null, the
        /// files are picked in a multi-select dialog instead. Each file runs in its own try block,
        /// so a failing file is logged and reported while the loop moves on to the next one. The
        /// grid is reloaded at the end, even when the dialog is cancelled. That reload also resumes
        /// the assessment auto-refresh suspended below.
        /// </summary>
        public void InstallTemplateFromFile(ArrayList poTemplateDownloadList = null, Form poParentFrm = null)
        {
            Logging.TraceEnterMethods(this);

            moFrmMain.SuspendAssessmentsAutoRefresh();

            // A caller-supplied list counts as ready to process; otherwise the flag is set only
            // after the dialog returns OK.
            var pbInteractiveMode = poTemplateDownloadList != null;

            // Message boxes are owned by the caller's form when one is given, otherwise by the
            // main form.
            var po_ParentFrm = poParentFrm ?? moFrmMain;
            if (!pbInteractiveMode)
            {
                var loDlg = new OpenFileDialog
                {
                    Multiselect = true,
                    InitialDirectory = msTemplatesFolder,
                    Filter = LanguageHandler.AllText.Labels.T_Templates + @"|*." + moAMEngine.AppHandler.BrandingSettings.TemplateFileExtension
                };
                if (loDlg.ShowDialog() == DialogResult.OK)
                {
                    // FileName is the first selected file, so its directory becomes the remembered
                    // folder and is persisted under the same key the constructor reads.
                    msTemplatesFolder = Path.GetDirectoryName(Path.GetFullPath(loDlg.FileName));
                    moAMEngine.AppHandler.DynamicSettings.SetStringValue("TemplatesFolder", msTemplatesFolder);
                    poTemplateDownloadList = new ArrayList(loDlg.FileNames);
                    pbInteractiveMode = true;
                }
            }

            if (pbInteractiveMode)
            {
                var ltDownloadDateTime = new DateTime(); // initialized to DateTime.MinValue
                foreach (string tsSingleTemplateDownloadFile in poTemplateDownloadList)
                {
                    try
                    {
                        var tsCurrentTemplateInfoAtCatalogHead = Path.GetFileName(tsSingleTemplateDownloadFile) + " - ";

                        LanguageHandler.C_AllText.C_AllLabels loL = LanguageHandler.AllText.Labels;
                        // The progress display is opened with 5 steps, matching the five
                        // NextProgressStep calls on the successful path: container open (1) and
                        // (2), preparation, upload, and refresh.
                        Handler.ShowProgress(loL.T_PrepareInstallation, "", true, 5, moFrmMain);
                        Handler.NextProgressStep(tsCurrentTemplateInfoAtCatalogHead + loL.T_ContainerOpen + @" (1)");

                        // a little bit magic in two steps for more informative step-position-counter
                        BaseZipFile loAuxZipFile = ContainerStructure.Open(tsSingleTemplateDownloadFile, "");
                        // A light first open only confirms that the container carries a template
                        // record entry; files without one fail here, before the full load.
                        if (!ContainerStructure.SpecialEntryExists(loAuxZipFile,
                            ContainerStructure.SpecialEntries.AM_TemplateRecord))
                        {
                            throw new Exception(LanguageHandler.AllText.Messages.Informations.T_NoTemplateRecord);
                        }
                        loAuxZipFile.Close();

                        Handler.NextProgressStep(tsCurrentTemplateInfoAtCatalogHead + loL.T_ContainerOpen + @" (2)");
                        // Full load of the container, whose metadata says whether its bindings
                        // allow installation.
                        var loNewContainer = new Container();
                        loNewContainer.LoadContainer(false, tsSingleTemplateDownloadFile, true);

                        // bad bindings?
                        if (!loNewContainer.MetaData.LastIsInstallableState)
                        {
                            // With no stored reason, a generic message naming the file is thrown;
                            // otherwise the container's own reason is used.
                            if (loNewContainer.MetaData.LastIsInstallableStateMessage == null)
                            { 
                                throw new Exception(string.Format(
                                    "%Die Vorlage '{0}' enthält Fehler und kann nicht installiert werden.",
                                    Path.GetFileName(tsSingleTemplateDownloadFile)));
                            }
                            else
                            {
                                throw new Exception(loNewContainer.MetaData.LastIsInstallableStateMessage);
                            }
                        }

                        // Only the template record is kept from the loaded container; the
                        // container reference is dropped.
                        TemplatesRecord loNewTemplateRecord = loNewContainer.TemplateRecord;
                        loNewContainer = null;

                        // template binding vendor must be a part of vendortemplates
                        // 1 of 3 cases are allowed:
                        // - template modul is for the customer singulary, customer is innitialized by company
                        // - template modul is for the vendor, bindingTenant field is not required
                        // - template modul is for the vendor, bindingTenant field must match the initialized customer
                        if ((moAMEngine.BindingVendor ?? "") == (loNewTemplateRecord.BindingVendor ?? ""))
                        {
                            // Taken when the template's vendor equals the engine's BindingVendor
                            // (null counts as empty). Installation then needs a matching
                            // vendor-template license.
                            var pbVendorLicensePresent = false;
                            List<VendortemplatesRecord> ltLicensedVendorTemplates =
                                moAMEngine.DAOReadAllVendorTemplates();
                            // A null license list fails at once; an empty list falls through to
                            // the not-licensed error below.
                            if (ltLicensedVendorTemplates == null)
                            {
                                throw new Exception(string.Format(
                                    LanguageHandler.AllText.Messages.Informations.T1_NoVendorTemplateLicenses,
                                    moAMEngine.BindingVendor));
                            }

                            // Without a BindingCustomer, a license matches when its template and
                            // vendor bindings equal the record's, compared case-insensitively
                            // through ToUpper.
                            if (string.IsNullOrWhiteSpace(loNewTemplateRecord.BindingCustomer))
                            {
                                foreach (VendortemplatesRecord loVTR in ltLicensedVendorTemplates)
                                {
                                    if ((loNewTemplateRecord.BindingTemplate.ToUpper() ?? "") == (loVTR.BindingTemplate.ToUpper() ?? ""))
                                    {
                                        if ((loNewTemplateRecord.BindingVendor.ToUpper() ?? "") == (loVTR.BindingVendor.ToUpper() ?? ""))
                                        {
                                            pbVendorLicensePresent = true;
                                            break;
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // With a BindingCustomer, the license must also match, and the
                                // customer must equal the "Company" binding of the application
                                // license, compared case-insensitively.
                                foreach (VendortemplatesRecord loVTR in ltLicensedVendorTemplates)
                                {
                                    if ((loNewTemplateRecord.BindingTemplate.ToUpper() ?? "") == (loVTR.BindingTemplate.ToUpper() ?? ""))
                                    {
                                        if ((loNewTemplateRecord.BindingVendor.ToUpper() ?? "") == (loVTR.BindingVendor.ToUpper() ?? ""))
                                        {
                                            if ((loNewTemplateRecord.BindingCustomer.ToUpper() ?? "") == ((ApplicationLicense.GetBinding("Company", "").ToString()).ToUpper() ?? ""))
                                            {
                                                pbVendorLicensePresent = true;
                                                break;
                                            }
                                        }
                                    }
                                }
                            }

                            // The error message depends on whether the template is bound to a
                            // customer.
                            if (!pbVendorLicensePresent)
                            {
                                if (string.IsNullOrWhiteSpace(loNewTemplateRecord.BindingCustomer))
                                {
                                    throw new Exception(string.Format(
                                        LanguageHandler.AllText.Messages.Informations.T2_NoVendorTemplateLicense,
                                        loNewTemplateRecord.BindingTemplate,
                                        loNewTemplateRecord.BindingVendor));
                                }
                                else
                                {
                                    throw new Exception(string.Format(
                                        LanguageHandler.AllText.Messages.Informations.T5_NoVendorCustomerTemplateLicense,
                                        moAMEngine.BindingCustomer,
                                        Environment.NewLine, string.Format("Lizenzgruppe '{0}' / Beschreibung '{1}'",
                                            loNewTemplateRecord.BindingTemplate, loNewTemplateRecord.Description),
                                        Environment.NewLine,
                                        loNewTemplateRecord.BindingVendor));
                                }
                            }
                        }
                        else if ((loNewTemplateRecord.BindingVendor ?? "") !=
                                 (moAMEngine.BindingCustomer ?? "")) // allow vendor distribution also
                        {
                            // Reached when the vendor differs from the engine's BindingVendor. The
                            // install is refused unless the vendor equals the engine's
                            // BindingCustomer, in which case it goes ahead with no license lookup.
                            throw new Exception(string.Format(
                                LanguageHandler.AllText.Messages.Informations.T5_NoVendorCustomerTemplateLicense,
                                moAMEngine.BindingCustomer,
                                Environment.NewLine, string.Format("Lizenzgruppe '{0}' / Beschreibung '{1}'",
                                    loNewTemplateRecord.BindingTemplate, loNewTemplateRecord.Description),
                                Environment.NewLine,
                                loNewTemplateRecord.BindingVendor));
                        }

                        Handler.NextProgressStep(tsCurrentTemplateInfoAtCatalogHead +
                                                 LanguageHandler.AllText.Labels.T_PrepareInstallation);

                        // Stays true to install without asking; it turns false only when an
                        // existing version is still used by open assessments.
                        var pbIgnoreUserInput = true;
                        // A record without Identity uses its BindingTemplate as identity, so the
                        // lookup below always has a key.
                        if (loNewTemplateRecord.Identity == null)
                        {
                            loNewTemplateRecord.Identity = loNewTemplateRecord.BindingTemplate;
                        }

                        // An installed template with the same identity, template binding, vendor
                        // and version is replaced rather than added alongside.
                        TemplatesRecord loOldTemplateRecord = moAMEngine.DAOReadTemplate(
                            loNewTemplateRecord.Identity,
                            loNewTemplateRecord.BindingTemplate,
                            loNewTemplateRecord.BindingVendor,
                            loNewTemplateRecord.Version);

                        var pbReplace = false;
                        if (loOldTemplateRecord != null)
                        {
                            pbReplace = true;
                            // Counts assessments of the installed version that are not completed.
                            // For example, 3 such assessments close the progress, show a message
                            // with the count 3, and install nothing. With 0, the replacement goes
                            // ahead.
                            var lnCurrentAssessments = GetTemplateAssessments(loOldTemplateRecord.ID).Count;
                            if (lnCurrentAssessments > 0)
                            {
                                Handler.CloseProgress();
                                pbIgnoreUserInput = false;
                                var tsReason = string.Format(
                                    LanguageHandler.AllText.Messages.Informations.T5_TemplateExistsNotInstalled,
                                    loNewTemplateRecord.BindingTemplate, loNewTemplateRecord.BindingVendor,
                                    loNewTemplateRecord.Identity, loNewTemplateRecord.Version,
                                    lnCurrentAssessments);
                                MessageBoxEx.Show(po_ParentFrm, tsReason,
                                    LanguageHandler.AllText.Labels.T_InstallTemplate,
                                    MessageBoxButtons.OK, MessageBoxIcon.Information);
                            }
                        }

                        if (pbIgnoreUserInput)
                        {
                            // Runs both for a fresh install and for a replacement with no open
                            // assessments.
                            Cursor.Current = Cursors.WaitCursor;
                            Handler.NextProgressStep(tsCurrentTemplateInfoAtCatalogHead +
                                                     LanguageHandler.AllText.Labels.T_UploadTemplate);
                            // A replacement passes the old record's ID; a new install passes
                            // Guid.Empty. The download time is DateTime.MinValue in both cases.
                            if (pbReplace)
                            {
                                moAMEngine.InstallTemplateContainer(tsSingleTemplateDownloadFile, pbReplace,
                                    ltDownloadDateTime, loOldTemplateRecord.ID);
                            }
                            else
                            {
                                moAMEngine.InstallTemplateContainer(tsSingleTemplateDownloadFile, pbReplace,
                                    ltDownloadDateTime, Guid.Empty);
                            }

                            // Completes the last progress step before closing the display and
                            // reporting replaced or installed by name.
                            Handler.NextProgressStep(LanguageHandler.AllText.Labels.T_RefreshUC);
                            Handler.CloseProgress();
                            Cursor.Current = Cursors.Default;

                            if (pbReplace)
                            {
                                MessageBoxEx.Show(po_ParentFrm,
                                    string.Format(LanguageHandler.AllText.Messages.Informations.T1_TemplateReplaced,
                                        loNewTemplateRecord.Name),
                                    LanguageHandler.AllText.Labels.T_InstallTemplate,
                                    MessageBoxButtons.OK, MessageBoxIcon.Information);
                            }
                            else
                            {
                                MessageBoxEx.Show(po_ParentFrm,
                                    string.Format(LanguageHandler.AllText.Messages.Informations.T1_TemplateInstalled,
                                        loNewTemplateRecord.Name),
                                    LanguageHandler.AllText.Labels.T_InstallTemplate,
                                    MessageBoxButtons.OK, MessageBoxIcon.Information);
                            }
                        }
                    }
                    catch (Exception loException)
                    {
                        // Logs the file and exception, then shows it through the main form, and
                        // the loop continues with the next file.
                        moLogger.Error("InstallTemplateFromFile: '{0}' {1}", tsSingleTemplateDownloadFile, loException);
                        moFrmMain.HandleException(moFrmMain, loException, false);
                    }
                    finally
                    {
                        // Runs after every file, including failures and skipped replacements, so
                        // no progress window or wait cursor is left behind.
                        Handler.CloseProgress();
                        Cursor.Current = Cursors.Default;
                    }
                }
            }

            // Reloads even when nothing was installed, and resumes the auto-refresh suspended at
            // the start.
            ReloadTemplatesData();

            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Collects the records of all selected rows first, then asks for confirmation once for the
        /// whole set. Each template still used by assessments that are not completed is skipped
        /// with an information message giving its name, identity, version and count. The others are
        /// uninstalled one by one.
        /// </summary>
        public void UninstallSelectedTemplates()
        {
            Logging.TraceEnterMethods(this);

            var loSelectedTemplates = new List<TemplatesRecord>();
            foreach (GridRow loRow in moGrid.PrimaryGrid.SelectedRows)
            {
                loSelectedTemplates.Add((TemplatesRecord) loRow.Tag);
            }

            if (loSelectedTemplates.Count > 0)
            {
                if (MessageBoxEx.Show(moFrmMain, LanguageHandler.AllText.Messages.Questions.T_DeleteSelectedTemplatesYN,
                    LanguageHandler.AllText.Labels.T_Delete,
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    Cursor.Current = Cursors.WaitCursor;
                    foreach (TemplatesRecord loTemplateRecord in loSelectedTemplates)
                    {
                        var poDoUninstall = false;
                        var lnCurrentAssessments = GetTemplateAssessments(loTemplateRecord.ID).Count;
                        // Zero open assessments lets this template be uninstalled; any other count
                        // only informs the user.
                        if (lnCurrentAssessments == 0) poDoUninstall = true;
                        else
                        {
                            // The wait cursor is reset before the dialog and set again for the
                            // next uninstall.
                            Cursor.Current = Cursors.Default;
                            var tsReason = string.Format(
                                LanguageHandler.AllText.Messages.Questions.T5_DeleteTemplateInUse,
                                loTemplateRecord.Name, loTemplateRecord.Identity, loTemplateRecord.Version,
                                lnCurrentAssessments, Environment.NewLine + Environment.NewLine);
                            moFrmMain.InfoMsgDialog(moFrmMain, tsReason);
                        }

                        if (poDoUninstall)
                        {
                            Cursor.Current = Cursors.WaitCursor;
                            moAMEngine.UninstallTemplate(loTemplateRecord.ID);
                        }
                    }
                }
            }

            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Builds one OR group containing a single AND chain: "id_vorlage" equals the template ID
        /// and "status" is not Completed. The callers use only the count of the returned
        /// assessments.
        /// </summary>
        private List<AssessmentsRecord> GetTemplateAssessments(Guid poTemplateID)
        {
            Logging.TraceEnterMethods(this);

            var loQuery = new Query();
            var poCondition1 = new WhereCondition("id_vorlage", ConditionOperators.Equal, poTemplateID);
            var poCondition2 = new WhereCondition("status", ConditionOperators.NotEqual,
                AssessmentsRecord.AssessmentState.Completed)
            {
                AndCondition = null
            };
            // Linking the status condition as the AND part makes both tests apply to the same row.
            poCondition1.AndCondition = poCondition2;

            // With only this group added, the query has no alternatives beyond the two chained
            // conditions.
            loQuery.OrConditions.Add(poCondition1);

            Logging.TraceLeaveMethods(this);
            return moAMEngine.DAOReadAssessments(loQuery);
        }

        #endregion
    }
}
