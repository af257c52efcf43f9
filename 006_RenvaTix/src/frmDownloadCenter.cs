/*
 * Shows a modal dialog listing the components the update server offers, and downloads the one the
 * user picks. ShowDownloadCenter sets the localised texts and fills the list behind a progress
 * window, then opens the dialog, so callers use it rather than ShowDialog. FillList asks the
 * server for the edition group through moHandler, and AddGroup asks for each binding group through
 * its own slave handler. Each row keeps its Component in Tag, and the selection handler and the
 * download button read it from there. The maintenance label is filled in the same pass.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Windows.Forms;
using AMEngine;
using DevComponents.DotNetBar;
using MiveDor;
using RenviVik;
using AppHandler = PritaNex.Handler;

namespace RenvaTix
{
    /// <summary>
    /// Lists what the update server offers the licensee: the programs of the licence's edition
    /// and the add-ins and templates bound to the customer or vendor, each with its newest version,
    /// its release note and whether the installed program is up to date; the chosen component is
    /// downloaded into the download folder. Opening it counts as having seen the updates, so it
    /// raises HideUpdateOverlay.
    /// </summary>
    public partial class frmDownloadCenter : Form
    {
        private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
        private readonly Engine moAMEngine;
        private readonly frmMain moFrmMain;
        private readonly IWin32Window moOwner;
        /// <summary>
        /// Answers every server call for the edition group and supplies the maintenance end date;
        /// binding groups use their own slave handlers instead.
        /// </summary>
        private readonly BaseHandler moHandler = new BaseHandler();

        internal delegate void HideUpdateOverlayEventHandler();
        /// <summary>
        /// Raised from the Shown handler, which runs inside ShowDownloadCenter's ShowDialog call,
        /// so handlers must be attached before ShowDownloadCenter is called.
        /// </summary>
        internal event HideUpdateOverlayEventHandler HideUpdateOverlay;

        /// <summary>
        /// One offered component: its handler (null for the edition's own group), the group or
        /// binding it is asked under, and its name there.
        /// </summary>
        private sealed class Component
        {
            /// <summary>
            /// Every call site tests this for null and then uses moHandler in its place.
            /// </summary>
            internal BaseSlaveHandler Slave;
            internal string Key;
            internal string Element;
            /// <summary>
            /// This is the version read when the row was built, and both the release note and the
            /// download ask for it, so a version published later appears only after the dialog is
            /// opened again.
            /// </summary>
            internal string Version;
        }

        public frmDownloadCenter(Engine poAMEngine, frmMain poFrmMain, IWin32Window poOwner)
        {
            InitializeComponent();
            moAMEngine = poAMEngine;
            moFrmMain = poFrmMain;
            moOwner = poOwner;
        }

        /// <summary>
        /// The progress window is closed in finally. If FillList throws, the exception reaches the
        /// caller and the dialog is not shown.
        /// </summary>
        public void ShowDownloadCenter()
        {
            Logging.TraceEnterMethods(this);
            PritaNex.LanguageHandler.C_AllText loText = AppHandler.LanguageHandler.AllText;
            Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + loText.Labels.T_DownloadCenter;
            Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");
            lblItem.Text = loText.Labels.T_DownloadCenter;
            lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage("arrow_download", PritaNex.IconHandler.ImageSizes.Size24x24);
            chComponent.Text = loText.Labels.T_Component;
            chVersion.Text = loText.Labels.T_Version;
            chDate.Text = loText.Labels.T_Date;
            chState.Text = loText.Labels.T_Updates;
            btnDownload.Text = loText.Labels.T_Download;
            btnClose.Text = loText.Labels.T_Close;

            Cursor.Current = Cursors.WaitCursor;
            AppHandler.ShowProgress(loText.Labels.T_DownloadCenter, loText.Messages.Informations.T_ConnectingUpdateServer, true, 2, moOwner);
            try
            {
                AppHandler.NextProgressStep(loText.Messages.Informations.T_RetrievingVersion);
                FillList();
            }
            finally
            {
                AppHandler.CloseProgress();
                Cursor.Current = Cursors.Default;
            }
            Logging.TraceLeaveMethods(this);
            // Runs only after the progress window is closed, and blocks until the user closes the
            // dialog.
            ShowDialog(moOwner);
        }

        /// <summary>
        /// Whether the update server offers a newer version of the manager itself in the licence's
        /// edition (the start-up shows the update notice when it does).
        /// </summary>
        internal static bool IsUpdateAvailable(Engine poAMEngine)
        {
            // Static and uses its own BaseHandler, so the start-up check needs no form instance.
            return new BaseHandler().IsNewVersionAvailable(AppHandler.ApplicationLicense.Edition(), poAMEngine.AppHandler.BrandingSettings.ApplicationName, AppHandler.AppVersion);
        }

        private void FillList()
        {
            Logging.TraceEnterMethods(this);
            PritaNex.LanguageHandler.C_AllText loText = AppHandler.LanguageHandler.AllText;
            string lsEdition = AppHandler.ApplicationLicense.Edition();
            // Items and groups are both cleared, so calling FillList again does not add duplicate
            // rows or headers.
            lvComponents.Items.Clear();
            lvComponents.Groups.Clear();
            try
            {
                // The edition group has no slave handler, and a 404 for it is not caught in
                // AddGroup. It is turned into an error naming UpdateBaseURL. Any other failure
                // passes up unchanged.
                AddGroup(loText.Labels.T_Applications, null, lsEdition);
            }
            catch (WebException ex) when ((ex.Response as HttpWebResponse)?.StatusCode == HttpStatusCode.NotFound)
            {
                throw new Exception(string.Format(loText.Messages.Informations.T2_UpdateServer404, BaseHandler.UpdateBaseURL, Environment.NewLine), ex);
            }
            // The add-ins and templates of the bindings are offered only where the server has a
            // group for them.
            AddGroup("Add-Ins", new OAAddInHandler(), moAMEngine.BindingCustomer);
            AddGroup(loText.Labels.T_VendorTemplates, new OATemplateHandler(), moAMEngine.BindingVendor);
            AddGroup(loText.Labels.T_Templates, new OAXTemplateHandler(), moAMEngine.BindingVendor);

            DateTime ldMaintenanceEnd = moHandler.GetMaintananceEnd(AppHandler.ApplicationLicense.AccountNumber(), lsEdition);
            // DateTime.MinValue from the server is shown as "-" rather than as a date.
            lblMaintenance.Text = loText.Labels.T_Maintenance + ": " + (ldMaintenanceEnd == DateTime.MinValue ? "-" : ldMaintenanceEnd.ToShortDateString());
            if (lvComponents.Items.Count > 0)
            {
                // Selecting the first row raises SelectedIndexChanged, which loads that row's
                // release note and enables Download.
                lvComponents.Items[0].Selected = true;
            }
            Logging.TraceLeaveMethods(this);
        }

        private void AddGroup(string psTitle, BaseSlaveHandler poSlave, string psKey)
        {
            // A binding group with a blank key returns before any request, so it gets no header.
            if (poSlave != null && string.IsNullOrWhiteSpace(psKey))
            {
                return;
            }
            List<string> loElements;
            try
            {
                // If this call fails, the header below has not been added yet, so a skipped group
                // leaves no empty header. A group whose elements all lack a version still gets a
                // header with no rows.
                loElements = poSlave == null ? moHandler.GetElementsInLicenseGroup(psKey) : poSlave.GetElementsInLicenseGroup(psKey);
            }
            catch (WebException ex) when (poSlave != null && (ex.Response as HttpWebResponse)?.StatusCode == HttpStatusCode.NotFound)
            {
                // Only binding groups swallow a 404; the filter requires a slave handler.
                return;
            }
            var loGroup = new ListViewGroup(psTitle);
            lvComponents.Groups.Add(loGroup);
            PritaNex.LanguageHandler.C_AllText.C_AllMessages.C_Informations loInfos = AppHandler.LanguageHandler.AllText.Messages.Informations;
            foreach (string lsElement in loElements)
            {
                var loComponent = new Component { Slave = poSlave, Key = psKey, Element = lsElement };
                loComponent.Version = poSlave == null ? moHandler.GetCurrentVersionNumber(psKey, lsElement) : poSlave.GetCurrentVersionNumber(psKey, lsElement);
                // An element with no current version gets no row.
                if (loComponent.Version == null)
                {
                    continue;
                }
                DateTime ldDate = poSlave == null ? moHandler.GetReleaseDateOfCurrentVersion(psKey, lsElement) : poSlave.GetReleaseDateOfCurrentVersion(psKey, lsElement);
                string lsState;
                // Only the manager itself knows its installed version.
                if (poSlave == null && lsElement == moAMEngine.AppHandler.BrandingSettings.ApplicationName)
                {
                    // Only this one row compares the server version with the running AppVersion.
                    // It shows the new version when an update exists and the installed version
                    // when not.
                    lsState = moHandler.IsNewVersionAvailable(psKey, lsElement, AppHandler.AppVersion)
                        ? string.Format(loInfos.T1_Updatable, loComponent.Version)
                        : string.Format(loInfos.T1_Uptodate, AppHandler.AppVersion);
                }
                else
                {
                    // For every other component only the offered version can be shown.
                    lsState = string.Format(loInfos.T1_UpdateUnknown, loComponent.Version);
                }
                // The values follow the column order: component, version, date, state.
                lvComponents.Items.Add(new ListViewItem(new[] { lsElement, loComponent.Version, ldDate.ToShortDateString(), lsState }, loGroup) { Tag = loComponent });
            }
        }

        /// <summary>
        /// Chooses the release note language from the user's language file name.
        /// </summary>
        private BaseHandler.Language NoteLanguage()
        {
            string lsLanguage = moAMEngine.AppHandler.UserSettings.LanguageFile ?? "";
            // A name beginning with "en" in any case gives English. Anything else, including a
            // missing file (made "" above), gives German.
            return lsLanguage.StartsWith("en", StringComparison.OrdinalIgnoreCase) ? BaseHandler.Language.EN : BaseHandler.Language.DE;
        }

        private void lvComponents_SelectedIndexChanged(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // MultiSelect is off, so the count is 0 or 1. It drops to 0 while the selection is
                // cleared, and that empties the note.
                btnDownload.Enabled = lvComponents.SelectedItems.Count == 1;
                if (lvComponents.SelectedItems.Count == 1)
                {
                    var loComponent = (Component)lvComponents.SelectedItems[0].Tag;
                    txtReleaseNote.Text = loComponent.Slave == null
                        ? moHandler.GetReleaseNoteForVersion(loComponent.Key, loComponent.Element, loComponent.Version, NoteLanguage())
                        : loComponent.Slave.GetReleaseNoteForVersion(loComponent.Key, loComponent.Element, loComponent.Version, NoteLanguage());
                }
                else
                {
                    txtReleaseNote.Text = "";
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("lvComponents_SelectedIndexChanged: {0}", ex);
                // Server errors are logged and shown through the main form instead of leaving the
                // event handler.
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        private void btnDownload_Click(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            PritaNex.LanguageHandler.C_AllText loText = AppHandler.LanguageHandler.AllText;
            try
            {
                // Download is enabled only while exactly one row is selected, so index 0 exists
                // here.
                var loComponent = (Component)lvComponents.SelectedItems[0].Tag;
                string lsFolder = moAMEngine.AppHandler.SystemSettings.ResolvedApplicationDownloadDir;
                if (!Directory.Exists(lsFolder))
                {
                    Directory.CreateDirectory(lsFolder);
                }
                string lsSetupFile = loComponent.Slave == null
                    ? moHandler.GetSetupFileName(loComponent.Key, loComponent.Element, loComponent.Version)
                    : loComponent.Slave.GetSetupFileName(loComponent.Key, loComponent.Element, loComponent.Version);
                string lsTarget = Path.Combine(lsFolder, lsSetupFile);
                // If the file already exists, the user is asked whether to replace it. Any answer
                // but Yes stops before anything is downloaded.
                if (File.Exists(lsTarget) &&
                    MessageBoxEx.Show(this, string.Format(loText.Messages.Informations.T1_FileExists, lsTarget) + Environment.NewLine + loText.Labels.T_Replace + "?", loText.Labels.T_Download, MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes)
                {
                    return;
                }
                Cursor.Current = Cursors.WaitCursor;
                // The progress window belongs to this dialog rather than the main window, because
                // the dialog is modal.
                AppHandler.ShowProgress(loText.Labels.T_Download, string.Format(loText.Messages.Informations.T1_FileIsDownloading, lsSetupFile), true, 1, this);
                try
                {
                    // The path returned by DownloadVersion replaces the one built above, and that
                    // returned path is what the message shows.
                    lsTarget = loComponent.Slave == null
                        ? moHandler.DownloadVersion(loComponent.Key, loComponent.Element, loComponent.Version, lsFolder)
                        : loComponent.Slave.DownloadVersion(loComponent.Key, loComponent.Element, loComponent.Version, lsFolder);
                }
                finally
                {
                    AppHandler.CloseProgress();
                    Cursor.Current = Cursors.Default;
                }
                moFrmMain.InfoMsgDialog(this, loText.Labels.T_Downloaded + Environment.NewLine + lsTarget);
            }
            catch (Exception ex)
            {
                moLogger.Error("btnDownload_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }

        private void frmDownloadCenter_Shown(object sender, EventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                // Shown fires only once the dialog is actually displayed, so the overlay stays
                // when FillList failed and the dialog never opened.
                HideUpdateOverlay?.Invoke();
            }
            catch (Exception ex)
            {
                moLogger.Error("frmDownloadCenter_Shown: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Logging.TraceLeaveMethods(this);
        }
    }
}
