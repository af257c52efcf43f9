/*
 * Builds a single-choice list of Word templates from two sources and resolves the choice to a
 * local file path when the dialog closes with OK. Server templates get a null Tag and are
 * downloaded into the temp folder on close. Templates in the local folder carry their full path in
 * Tag and are used in place. ShowDialogSelect fills the list and returns Cancel without showing
 * the form if no template is found. The FormClosing handler does the download and can keep the
 * form open if the file cannot be written.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using AMEngine;
using RenviVik;
using AppHandler = PritaNex.Handler;

namespace RenvaTix.GUI.ModalForms
{
    /// <summary>
    /// Lets the user choose the Word template (.dotx) of an assessment's final report: the Office
    /// templates on the server and those in the application's template folder. A server template is
    /// downloaded into the temp folder when chosen; SelectedFQWordTemplate holds the full path of
    /// the chosen file after OK (null when nothing was chosen).
    /// </summary>
    public partial class frmSelectDotxDialog : Form
    {
        private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
        private Engine moAMEngine;

        public string SelectedFQWordTemplate;

        public frmSelectDotxDialog()
        {
            InitializeComponent();
        }

        public DialogResult ShowDialogSelect(Engine poAMEngine, IWin32Window poOwner, string psAssessmentName)
        {
            Logging.TraceEnterMethods(this);
            moAMEngine = poAMEngine;
            // Reset on every call, so a cancelled or empty run never returns the path from an
            // earlier call.
            SelectedFQWordTemplate = null;
            PritaNex.LanguageHandler.C_AllText loText = AppHandler.LanguageHandler.AllText;
            Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + loText.Labels.T_SelectWordTemplate;
            Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");
            lblItem.Text = loText.Labels.T_Report + ": " + psAssessmentName;
            lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage("word_build", PritaNex.IconHandler.ImageSizes.Size24x24);
            gpTemplates.Text = loText.Labels.T_AvailableDotxFiles;
            chName.Text = loText.Labels.T_WordTemplate;
            chLocation.Text = loText.Labels.T_Path;
            btnOK.Text = loText.Labels.T_BuildUC;
            btnCancel.Text = loText.Labels.T_Cancel;

            Cursor.Current = Cursors.WaitCursor;
            lvTemplates.Items.Clear();
            foreach (string lsName in moAMEngine.GetOfficeTemplateFilenames("dotx"))
            {
                // The Tag is null for a server template: it is downloaded when chosen.
                lvTemplates.Items.Add(new ListViewItem(new[] { Path.GetFileNameWithoutExtension(lsName), loText.Labels.T_Service }) { Tag = null, Name = lsName });
            }
            // The local folder is optional. If it is missing, only the server templates are
            // listed.
            string lsLocalDir = moAMEngine.AppHandler.SystemSettings.ResolvedApplicationTemplatesDir;
            if (Directory.Exists(lsLocalDir))
            {
                foreach (string lsFile in Directory.GetFiles(lsLocalDir, "*.dotx"))
                {
                    // Tag holds the full path and the second column shows the folder, while Name
                    // keeps the file name with its extension.
                    lvTemplates.Items.Add(new ListViewItem(new[] { Path.GetFileNameWithoutExtension(lsFile), lsLocalDir }) { Tag = lsFile, Name = Path.GetFileName(lsFile) });
                }
            }
            Cursor.Current = Cursors.Default;

            // With nothing to choose, the form is never shown and the caller receives Cancel.
            if (lvTemplates.Items.Count == 0)
            {
                DevComponents.DotNetBar.MessageBoxEx.Show(poOwner, loText.Messages.Errors.T_DotxNotFound, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                Logging.TraceLeaveMethods(this);
                return DialogResult.Cancel;
            }
            // Preselecting the first item raises SelectedIndexChanged, which enables OK.
            lvTemplates.Items[0].Selected = true;
            Logging.TraceLeaveMethods(this);
            return ShowDialog(poOwner);
        }

        private void lvTemplates_SelectedIndexChanged(object sender, EventArgs e)
        {
            // OK needs exactly one selected item; the list is set to single selection.
            btnOK.Enabled = lvTemplates.SelectedItems.Count == 1;
        }

        private void lvTemplates_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            if (lvTemplates.SelectedItems.Count == 1)
            {
                // On a modal form, setting DialogResult closes it, and closing runs through the
                // FormClosing handler below.
                DialogResult = DialogResult.OK;
            }
        }

        private void frmSelectDotxDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            // Resolution happens only on OK; closing with Cancel leaves SelectedFQWordTemplate
            // null.
            if (DialogResult == DialogResult.OK && lvTemplates.SelectedItems.Count == 1)
            {
                ListViewItem loItem = lvTemplates.SelectedItems[0];
                try
                {
                    if (loItem.Tag != null)
                    {
                        SelectedFQWordTemplate = (string)loItem.Tag;
                    }
                    else
                    {
                        Cursor.Current = Cursors.WaitCursor;
                        // The file keeps its server name, so choosing the same template again
                        // writes to the same temp path.
                        string lsTarget = Path.Combine(moAMEngine.AppHandler.SystemSettings.ResolvedApplicationTempDir, loItem.Name);
                        moAMEngine.DownloadOfficeTemplate(lsTarget);
                        SelectedFQWordTemplate = lsTarget;
                    }
                }
                catch (IOException ex)
                {
                    // The template of an earlier report may still be open in Word.
                    moLogger.Error("frmSelectDotxDialog_FormClosing: {0}", ex);
                    DevComponents.DotNetBar.MessageBoxEx.Show(this, string.Format(AppHandler.LanguageHandler.AllText.Messages.Informations.T1_WordTemplateInUse, loItem.Name), Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    // Cancelling the close keeps the dialog open so the user can close the file or
                    // pick another template, and SelectedFQWordTemplate is not set on this path.
                    e.Cancel = true;
                }
                finally
                {
                    Cursor.Current = Cursors.Default;
                }
            }
            Logging.TraceLeaveMethods(this);
        }
    }
}
