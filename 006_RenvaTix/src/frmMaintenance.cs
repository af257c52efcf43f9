/*
 * Shows a modal maintenance dialog with three tabs of buttons: general support tasks, this
 * application's own logs and settings, and a service reached through the engine. Callers must open
 * it through the ShowDialog(engine, main form) overload. That overload stores both references,
 * seeds the download folder and fills every caption, icon, tooltip and log-level state before the
 * window appears, and the click handlers depend on all of this. Each service-tab action first
 * needs an OK from a password dialog. Most handlers send failures to the main form's
 * HandleException, and several treat engine messages that start with "INF_" as information rather
 * than errors. A download-center instance is wired to this form's own update-overlay event, so
 * clearing the overlay there is passed on to this form's listeners.
 */
using AMEngine.Helper;
using RenvaTix.GUI.ModalForms;
using auditDAO.Records;
using MiveDor;
using DevComponents.DotNetBar.Controls;
using miteDex;
using ICSharpCode.SharpZipLib.Zip;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Windows.Forms;

namespace RenvaTix
{
    /// <summary>
    /// Modal dialog whose controls are built by InitializeComponent and relabelled at runtime. Its
    /// only state is the engine and main-form references, the download folder and the two cached
    /// log-level strings.
    /// </summary>
    public class frmMaintenance : Form
    {
        private System.ComponentModel.IContainer components;
        internal DevComponents.DotNetBar.PanelEx PanelEx1;
        internal DevComponents.DotNetBar.ButtonX btnClose;
        internal DevComponents.DotNetBar.SuperTabControl tcTools;
        internal DevComponents.DotNetBar.SuperTabControlPanel SuperTabControlPanel1;
        internal DevComponents.DotNetBar.SuperTabItem stiGeneral;
        internal DevComponents.DotNetBar.LabelX lblItem;
        internal DevComponents.DotNetBar.ButtonX btnTeamviewer;
        internal DevComponents.DotNetBar.ButtonX btnDownloadCenter;
        internal DevComponents.DotNetBar.ButtonX btnManageOfficeTemplates;
        internal DevComponents.DotNetBar.ButtonX btnForum;
        internal DevComponents.DotNetBar.SuperTabControlPanel SuperTabControlPanel4;
        internal DevComponents.DotNetBar.ButtonX btnServiceRestart;
        internal DevComponents.DotNetBar.SuperTabItem stiService;
        internal DevComponents.DotNetBar.ButtonX btnServiceLicense;
        internal DevComponents.DotNetBar.ButtonX btnDownloadLogsAS;
        internal DevComponents.DotNetBar.ButtonX btnSwitchLoglevelAS;
        internal DevComponents.DotNetBar.ButtonX btnDeleteLogsAS;
        internal DevComponents.DotNetBar.ButtonX btnLicensechangerequest;
        internal DevComponents.DotNetBar.SuperTabItem stiAuditManager;
        internal DevComponents.DotNetBar.SuperTabControlPanel stiAuditService;
        internal DevComponents.DotNetBar.SuperTabControlPanel SuperTabControlPanel5;
        internal DevComponents.DotNetBar.ButtonX btnDownloadLogsAM;
        internal DevComponents.DotNetBar.ButtonX btnSwitchLoglevelAM;
        internal DevComponents.DotNetBar.ButtonX btnDeleteLogsAM;
        internal DevComponents.DotNetBar.SuperTabItem stiManager;
        internal DevComponents.DotNetBar.ButtonX btnProxyCredentials;
        internal DevComponents.DotNetBar.ButtonX btnShowSystemConfig;
        /// <summary>
        /// Stays invisible; btnLicensechangerequest_Click only uses it to take the generated RTF
        /// string and save it as an .rtf file.
        /// </summary>
        internal RichTextBoxEx rtb;

        public bool AssessmentOrTemplateSwitched;
        public bool AssessmentDeleted;

        /// <summary>
        /// Set in ShowDialog and used as dialog owner and as the target of HandleException in
        /// nearly every handler, so it must be assigned before any event fires.
        /// </summary>
        private frmMain moFrmMain;
        /// <summary>
        /// Engine reference set in ShowDialog; supplies settings, icons, data access and all
        /// service operations used by the handlers.
        /// </summary>
        private AMEngine.Engine moAMEngine;
        /// <summary>
        /// Start folder for the license-change save dialog. ShowDialog seeds it from the engine's
        /// resolved download directory, and each save replaces it with the folder the user picked,
        /// for the life of this form instance only.
        /// </summary>
        private string msDownloadFolder = "";

        /// <summary>
        /// Backing field; always assign through moFrmDownloadCenter so the overlay event wiring
        /// stays in step with the stored instance.
        /// </summary>
        private frmDownloadCenter _moFrmDownloadCenter;
        private frmDownloadCenter moFrmDownloadCenter
        {
            get => _moFrmDownloadCenter;
            // Unsubscribes from the previous instance before storing the new one, then subscribes
            // to it. As a result only the most recently created download center can call
            // this_HideUpDateOverlay, and old instances no longer reach this form.
            set
            {
                if (_moFrmDownloadCenter != null)
                    _moFrmDownloadCenter.HideUpdateOverlay -= this_HideUpDateOverlay;
                _moFrmDownloadCenter = value;
                if (_moFrmDownloadCenter != null)
                    _moFrmDownloadCenter.HideUpdateOverlay += this_HideUpDateOverlay;
            }
        }
        /// <summary>
        /// NLog logger for this class; handler failures are written here before being passed to the
        /// main form.
        /// </summary>
        private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Cached minimum log levels for the service (AS) and for this application (AM). Each holds
        /// either a level name or the localized unknown text, and the unknown text disables the
        /// matching switch button.
        /// </summary>
        private string msNLogLevelAS = "", msNLogLevelAM = "";

        /// <summary>
        /// Only builds the controls; texts, icons and references are filled later by
        /// ShowDialog(engine, main form).
        /// </summary>
        public frmMaintenance()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Designer disposal: the container is disposed only on an explicit dispose with a non-null
        /// container, and base.Dispose sits in finally so it runs even if that throws.
        /// </summary>
        [DebuggerNonUserCode]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components != null)
                    components.Dispose();
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Designer layout: a header label on top, a tab control with three panels of 180x62
        /// buttons, and a bottom bar holding the close button and the hidden rtb. Captions
        /// beginning with "%" are design-time text, and SetupControls overwrites most of them.
        /// btnClose returns Cancel and is also the form's CancelButton, so Escape closes the
        /// dialog.
        /// </summary>
        [DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.PanelEx1 = new DevComponents.DotNetBar.PanelEx();
            this.rtb = new RichTextBoxEx();
            this.btnClose = new DevComponents.DotNetBar.ButtonX();
            this.tcTools = new DevComponents.DotNetBar.SuperTabControl();
            this.SuperTabControlPanel5 = new DevComponents.DotNetBar.SuperTabControlPanel();
            this.btnShowSystemConfig = new DevComponents.DotNetBar.ButtonX();
            this.btnProxyCredentials = new DevComponents.DotNetBar.ButtonX();
            this.btnDownloadLogsAM = new DevComponents.DotNetBar.ButtonX();
            this.btnSwitchLoglevelAM = new DevComponents.DotNetBar.ButtonX();
            this.btnDeleteLogsAM = new DevComponents.DotNetBar.ButtonX();
            this.stiManager = new DevComponents.DotNetBar.SuperTabItem();
            this.SuperTabControlPanel1 = new DevComponents.DotNetBar.SuperTabControlPanel();
            this.btnLicensechangerequest = new DevComponents.DotNetBar.ButtonX();
            this.btnForum = new DevComponents.DotNetBar.ButtonX();
            this.btnManageOfficeTemplates = new DevComponents.DotNetBar.ButtonX();
            this.btnTeamviewer = new DevComponents.DotNetBar.ButtonX();
            this.btnDownloadCenter = new DevComponents.DotNetBar.ButtonX();
            this.stiGeneral = new DevComponents.DotNetBar.SuperTabItem();
            this.SuperTabControlPanel4 = new DevComponents.DotNetBar.SuperTabControlPanel();
            this.btnDownloadLogsAS = new DevComponents.DotNetBar.ButtonX();
            this.btnSwitchLoglevelAS = new DevComponents.DotNetBar.ButtonX();
            this.btnDeleteLogsAS = new DevComponents.DotNetBar.ButtonX();
            this.btnServiceLicense = new DevComponents.DotNetBar.ButtonX();
            this.btnServiceRestart = new DevComponents.DotNetBar.ButtonX();
            this.stiService = new DevComponents.DotNetBar.SuperTabItem();
            this.lblItem = new DevComponents.DotNetBar.LabelX();
            this.stiAuditManager = new DevComponents.DotNetBar.SuperTabItem();
            this.stiAuditService = new DevComponents.DotNetBar.SuperTabControlPanel();
            this.PanelEx1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)this.tcTools).BeginInit();
            this.tcTools.SuspendLayout();
            this.SuperTabControlPanel5.SuspendLayout();
            this.SuperTabControlPanel1.SuspendLayout();
            this.SuperTabControlPanel4.SuspendLayout();
            this.SuspendLayout();
            //
            // PanelEx1
            //
            this.PanelEx1.CanvasColor = SystemColors.Control;
            this.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx1.Controls.Add(this.rtb);
            this.PanelEx1.Controls.Add(this.btnClose);
            this.PanelEx1.DisabledBackColor = Color.Empty;
            this.PanelEx1.Dock = DockStyle.Bottom;
            this.PanelEx1.Location = new Point(0, 212);
            this.PanelEx1.Margin = new Padding(2);
            this.PanelEx1.Name = "PanelEx1";
            this.PanelEx1.Padding = new Padding(4, 0, 0, 0);
            this.PanelEx1.Size = new Size(576, 33);
            this.PanelEx1.Style.Alignment = StringAlignment.Center;
            this.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
            this.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx1.Style.GradientAngle = 90;
            this.PanelEx1.TabIndex = 16;
            //
            // rtb
            //
            this.rtb.BackgroundStyle.Class = "RichTextBoxBorder";
            this.rtb.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.rtb.Location = new Point(12, 3);
            this.rtb.Name = "rtb";
            this.rtb.Rtf = "{\\rtf1\\ansi\\ansicpg1252\\deff0\\nouicompat\\deflang1031{\\fonttbl{\\f0\\fnil\\fcharset0 Microsoft Sans Serif;}}\r\n{\\*\\generator Riched20 10.0.19041}\\viewkind4\\uc1 \r\n\\pard\\f0\\fs17\\par\r\n}\r\n";
            this.rtb.Size = new Size(92, 26);
            this.rtb.TabIndex = 13;
            this.rtb.Visible = false;
            //
            // btnClose
            //
            this.btnClose.AccessibleRole = AccessibleRole.PushButton;
            this.btnClose.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnClose.DialogResult = DialogResult.Cancel;
            this.btnClose.Dock = DockStyle.Right;
            this.btnClose.Location = new Point(501, 0);
            this.btnClose.Margin = new Padding(2);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new Size(75, 33);
            this.btnClose.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnClose.TabIndex = 1;
            this.btnClose.Text = "%Schliessen";
            //
            // tcTools
            //
            this.tcTools.BackColor = Color.FromArgb(255, 255, 255);
            this.tcTools.ControlBox.CloseBox.Name = "";
            this.tcTools.ControlBox.MenuBox.Name = "";
            this.tcTools.ControlBox.Name = "";
            this.tcTools.ControlBox.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] { this.tcTools.ControlBox.MenuBox, this.tcTools.ControlBox.CloseBox });
            this.tcTools.Controls.Add(this.SuperTabControlPanel1);
            this.tcTools.Controls.Add(this.SuperTabControlPanel5);
            this.tcTools.Controls.Add(this.SuperTabControlPanel4);
            this.tcTools.Dock = DockStyle.Fill;
            this.tcTools.ForeColor = Color.Black;
            this.tcTools.Location = new Point(0, 36);
            this.tcTools.Name = "tcTools";
            this.tcTools.ReorderTabsEnabled = true;
            this.tcTools.SelectedTabFont = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Bold);
            this.tcTools.SelectedTabIndex = 0;
            this.tcTools.Size = new Size(576, 176);
            this.tcTools.TabFont = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            this.tcTools.TabIndex = 17;
            this.tcTools.Tabs.AddRange(new DevComponents.DotNetBar.BaseItem[] { this.stiGeneral, this.stiManager, this.stiService });
            this.tcTools.Text = "%Spezial";
            //
            // SuperTabControlPanel5
            //
            this.SuperTabControlPanel5.Controls.Add(this.btnShowSystemConfig);
            this.SuperTabControlPanel5.Controls.Add(this.btnProxyCredentials);
            this.SuperTabControlPanel5.Controls.Add(this.btnDownloadLogsAM);
            this.SuperTabControlPanel5.Controls.Add(this.btnSwitchLoglevelAM);
            this.SuperTabControlPanel5.Controls.Add(this.btnDeleteLogsAM);
            this.SuperTabControlPanel5.Dock = DockStyle.Fill;
            this.SuperTabControlPanel5.Location = new Point(0, 25);
            this.SuperTabControlPanel5.Name = "SuperTabControlPanel5";
            this.SuperTabControlPanel5.Size = new Size(576, 151);
            this.SuperTabControlPanel5.TabIndex = 0;
            this.SuperTabControlPanel5.TabItem = this.stiManager;
            //
            // btnShowSystemConfig
            //
            this.btnShowSystemConfig.AccessibleRole = AccessibleRole.PushButton;
            this.btnShowSystemConfig.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnShowSystemConfig.Image = RenvaTix.Properties.Resources.Application32;
            this.btnShowSystemConfig.ImageTextSpacing = 5;
            this.btnShowSystemConfig.Location = new Point(198, 82);
            this.btnShowSystemConfig.Name = "btnShowSystemConfig";
            this.btnShowSystemConfig.Size = new Size(180, 62);
            this.btnShowSystemConfig.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnShowSystemConfig.TabIndex = 19;
            this.btnShowSystemConfig.Text = "%SystemConfig...";
            this.btnShowSystemConfig.Click += new EventHandler(this.btnShowSystemConfig_Click);
            //
            // btnProxyCredentials
            //
            this.btnProxyCredentials.AccessibleRole = AccessibleRole.PushButton;
            this.btnProxyCredentials.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnProxyCredentials.Enabled = false;
            this.btnProxyCredentials.Image = RenvaTix.Properties.Resources.Application32;
            this.btnProxyCredentials.ImageTextSpacing = 5;
            this.btnProxyCredentials.Location = new Point(10, 82);
            this.btnProxyCredentials.Name = "btnProxyCredentials";
            this.btnProxyCredentials.Size = new Size(180, 62);
            this.btnProxyCredentials.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnProxyCredentials.TabIndex = 18;
            this.btnProxyCredentials.Text = "%Proxyanmeldung...";
            this.btnProxyCredentials.Click += new EventHandler(this.btnProxyCredentials_Click);
            //
            // btnDownloadLogsAM
            //
            this.btnDownloadLogsAM.AccessibleRole = AccessibleRole.PushButton;
            this.btnDownloadLogsAM.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnDownloadLogsAM.Image = RenvaTix.Properties.Resources.Application32;
            this.btnDownloadLogsAM.ImageTextSpacing = 5;
            this.btnDownloadLogsAM.Location = new Point(386, 9);
            this.btnDownloadLogsAM.Name = "btnDownloadLogsAM";
            this.btnDownloadLogsAM.Padding = new Padding(0, 0, 5, 0);
            this.btnDownloadLogsAM.Size = new Size(180, 62);
            this.btnDownloadLogsAM.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnDownloadLogsAM.TabIndex = 17;
            this.btnDownloadLogsAM.Text = "Logs speichern...";
            this.btnDownloadLogsAM.TextAlignment = DevComponents.DotNetBar.eButtonTextAlignment.Left;
            this.btnDownloadLogsAM.Click += new EventHandler(this.btnDownloadLogsAM_Click);
            //
            // btnSwitchLoglevelAM
            //
            this.btnSwitchLoglevelAM.AccessibleRole = AccessibleRole.PushButton;
            this.btnSwitchLoglevelAM.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnSwitchLoglevelAM.Image = RenvaTix.Properties.Resources.Application32;
            this.btnSwitchLoglevelAM.ImageTextSpacing = 5;
            this.btnSwitchLoglevelAM.Location = new Point(198, 9);
            this.btnSwitchLoglevelAM.Name = "btnSwitchLoglevelAM";
            this.btnSwitchLoglevelAM.Padding = new Padding(0, 0, 5, 0);
            this.btnSwitchLoglevelAM.Size = new Size(180, 62);
            this.btnSwitchLoglevelAM.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnSwitchLoglevelAM.TabIndex = 16;
            this.btnSwitchLoglevelAM.Text = "LogLevel umschalten";
            this.btnSwitchLoglevelAM.Click += new EventHandler(this.btnSwitchLoglevelAM_Click);
            //
            // btnDeleteLogsAM
            //
            this.btnDeleteLogsAM.AccessibleDescription = "";
            this.btnDeleteLogsAM.AccessibleRole = AccessibleRole.PushButton;
            this.btnDeleteLogsAM.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnDeleteLogsAM.Image = RenvaTix.Properties.Resources.Application32;
            this.btnDeleteLogsAM.ImageTextSpacing = 5;
            this.btnDeleteLogsAM.Location = new Point(10, 9);
            this.btnDeleteLogsAM.Name = "btnDeleteLogsAM";
            this.btnDeleteLogsAM.Padding = new Padding(0, 0, 5, 0);
            this.btnDeleteLogsAM.Size = new Size(180, 62);
            this.btnDeleteLogsAM.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnDeleteLogsAM.TabIndex = 15;
            this.btnDeleteLogsAM.Text = "Logs löschen";
            this.btnDeleteLogsAM.Click += new EventHandler(this.btnDeleteLogsAM_Click);
            //
            // stiManager
            //
            this.stiManager.AttachedControl = this.SuperTabControlPanel5;
            this.stiManager.GlobalItem = false;
            this.stiManager.Name = "stiManager";
            this.stiManager.Text = "dorvitec auditManager";
            //
            // SuperTabControlPanel1
            //
            this.SuperTabControlPanel1.Controls.Add(this.btnLicensechangerequest);
            this.SuperTabControlPanel1.Controls.Add(this.btnForum);
            this.SuperTabControlPanel1.Controls.Add(this.btnManageOfficeTemplates);
            this.SuperTabControlPanel1.Controls.Add(this.btnTeamviewer);
            this.SuperTabControlPanel1.Controls.Add(this.btnDownloadCenter);
            this.SuperTabControlPanel1.Dock = DockStyle.Fill;
            this.SuperTabControlPanel1.Location = new Point(0, 25);
            this.SuperTabControlPanel1.Name = "SuperTabControlPanel1";
            this.SuperTabControlPanel1.Size = new Size(576, 151);
            this.SuperTabControlPanel1.TabIndex = 1;
            this.SuperTabControlPanel1.TabItem = this.stiGeneral;
            //
            // btnLicensechangerequest
            //
            this.btnLicensechangerequest.AccessibleRole = AccessibleRole.PushButton;
            this.btnLicensechangerequest.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnLicensechangerequest.Image = RenvaTix.Properties.Resources.Application32;
            this.btnLicensechangerequest.Location = new Point(198, 77);
            this.btnLicensechangerequest.Name = "btnLicensechangerequest";
            this.btnLicensechangerequest.Size = new Size(180, 62);
            this.btnLicensechangerequest.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnLicensechangerequest.TabIndex = 13;
            this.btnLicensechangerequest.Text = "%Lizenzänderungen";
            this.btnLicensechangerequest.Click += new EventHandler(this.btnLicensechangerequest_Click);
            //
            // btnForum
            //
            this.btnForum.AccessibleRole = AccessibleRole.PushButton;
            this.btnForum.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnForum.Image = RenvaTix.Properties.Resources.Application32;
            this.btnForum.ImageTextSpacing = 5;
            this.btnForum.Location = new Point(10, 77);
            this.btnForum.Name = "btnForum";
            this.btnForum.Size = new Size(180, 62);
            this.btnForum.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnForum.TabIndex = 12;
            this.btnForum.Text = "%dorvitec Forum";
            this.btnForum.Click += new EventHandler(this.btnForum_Click);
            //
            // btnManageOfficeTemplates
            //
            this.btnManageOfficeTemplates.AccessibleRole = AccessibleRole.PushButton;
            this.btnManageOfficeTemplates.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnManageOfficeTemplates.Image = RenvaTix.Properties.Resources.Application32;
            this.btnManageOfficeTemplates.ImageTextSpacing = 5;
            this.btnManageOfficeTemplates.Location = new Point(198, 9);
            this.btnManageOfficeTemplates.Name = "btnManageOfficeTemplates";
            this.btnManageOfficeTemplates.Size = new Size(180, 62);
            this.btnManageOfficeTemplates.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnManageOfficeTemplates.TabIndex = 9;
            this.btnManageOfficeTemplates.Text = "%Office-Vorlagen verwalten...";
            this.btnManageOfficeTemplates.Click += new EventHandler(this.btnManageOfficeTemplates_Click);
            //
            // btnTeamviewer
            //
            this.btnTeamviewer.AccessibleRole = AccessibleRole.PushButton;
            this.btnTeamviewer.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnTeamviewer.Image = RenvaTix.Properties.Resources.Application32;
            this.btnTeamviewer.ImageTextSpacing = 5;
            this.btnTeamviewer.Location = new Point(10, 9);
            this.btnTeamviewer.Name = "btnTeamviewer";
            this.btnTeamviewer.Size = new Size(180, 62);
            this.btnTeamviewer.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnTeamviewer.TabIndex = 8;
            this.btnTeamviewer.Text = "%TeamViewer...";
            this.btnTeamviewer.Click += new EventHandler(this.btnTeamviewer_Click);
            //
            // btnDownloadCenter
            //
            this.btnDownloadCenter.AccessibleRole = AccessibleRole.PushButton;
            this.btnDownloadCenter.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnDownloadCenter.Image = RenvaTix.Properties.Resources.Application32;
            this.btnDownloadCenter.ImageTextSpacing = 5;
            this.btnDownloadCenter.Location = new Point(386, 9);
            this.btnDownloadCenter.Name = "btnDownloadCenter";
            this.btnDownloadCenter.Size = new Size(180, 62);
            this.btnDownloadCenter.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnDownloadCenter.TabIndex = 7;
            this.btnDownloadCenter.Text = "%Downloads...";
            this.btnDownloadCenter.Click += new EventHandler(this.btnDownloadCenter_Click);
            //
            // stiGeneral
            //
            this.stiGeneral.AttachedControl = this.SuperTabControlPanel1;
            this.stiGeneral.GlobalItem = false;
            this.stiGeneral.Name = "stiGeneral";
            this.stiGeneral.Text = "%Allgemein";
            this.stiGeneral.Click += new EventHandler(this.stiGeneral_Click);
            //
            // SuperTabControlPanel4
            //
            this.SuperTabControlPanel4.Controls.Add(this.btnDownloadLogsAS);
            this.SuperTabControlPanel4.Controls.Add(this.btnSwitchLoglevelAS);
            this.SuperTabControlPanel4.Controls.Add(this.btnDeleteLogsAS);
            this.SuperTabControlPanel4.Controls.Add(this.btnServiceLicense);
            this.SuperTabControlPanel4.Controls.Add(this.btnServiceRestart);
            this.SuperTabControlPanel4.Dock = DockStyle.Fill;
            this.SuperTabControlPanel4.Location = new Point(0, 25);
            this.SuperTabControlPanel4.Name = "SuperTabControlPanel4";
            this.SuperTabControlPanel4.Size = new Size(576, 151);
            this.SuperTabControlPanel4.TabIndex = 0;
            this.SuperTabControlPanel4.TabItem = this.stiService;
            //
            // btnDownloadLogsAS
            //
            this.btnDownloadLogsAS.AccessibleRole = AccessibleRole.PushButton;
            this.btnDownloadLogsAS.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnDownloadLogsAS.Image = RenvaTix.Properties.Resources.Application32;
            this.btnDownloadLogsAS.ImageTextSpacing = 5;
            this.btnDownloadLogsAS.Location = new Point(386, 82);
            this.btnDownloadLogsAS.Name = "btnDownloadLogsAS";
            this.btnDownloadLogsAS.Padding = new Padding(0, 0, 5, 0);
            this.btnDownloadLogsAS.Size = new Size(180, 62);
            this.btnDownloadLogsAS.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnDownloadLogsAS.TabIndex = 14;
            this.btnDownloadLogsAS.Text = "%Logs herunterladen...";
            this.btnDownloadLogsAS.TextAlignment = DevComponents.DotNetBar.eButtonTextAlignment.Left;
            this.btnDownloadLogsAS.Click += new EventHandler(this.btnDownloadLogsAS_Click);
            //
            // btnSwitchLoglevelAS
            //
            this.btnSwitchLoglevelAS.AccessibleRole = AccessibleRole.PushButton;
            this.btnSwitchLoglevelAS.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnSwitchLoglevelAS.Image = RenvaTix.Properties.Resources.Application32;
            this.btnSwitchLoglevelAS.ImageTextSpacing = 5;
            this.btnSwitchLoglevelAS.Location = new Point(10, 82);
            this.btnSwitchLoglevelAS.Name = "btnSwitchLoglevelAS";
            this.btnSwitchLoglevelAS.Padding = new Padding(0, 0, 5, 0);
            this.btnSwitchLoglevelAS.Size = new Size(180, 62);
            this.btnSwitchLoglevelAS.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnSwitchLoglevelAS.TabIndex = 13;
            this.btnSwitchLoglevelAS.Text = "%LogLevel umschalten";
            this.btnSwitchLoglevelAS.Click += new EventHandler(this.btnSwitchLoglevelAS_Click);
            //
            // btnDeleteLogsAS
            //
            this.btnDeleteLogsAS.AccessibleDescription = "";
            this.btnDeleteLogsAS.AccessibleRole = AccessibleRole.PushButton;
            this.btnDeleteLogsAS.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnDeleteLogsAS.Image = RenvaTix.Properties.Resources.Application32;
            this.btnDeleteLogsAS.ImageTextSpacing = 5;
            this.btnDeleteLogsAS.Location = new Point(198, 82);
            this.btnDeleteLogsAS.Name = "btnDeleteLogsAS";
            this.btnDeleteLogsAS.Padding = new Padding(0, 0, 5, 0);
            this.btnDeleteLogsAS.Size = new Size(180, 62);
            this.btnDeleteLogsAS.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnDeleteLogsAS.TabIndex = 12;
            this.btnDeleteLogsAS.Text = "%Logs löschen";
            this.btnDeleteLogsAS.Click += new EventHandler(this.btnDeleteLogs_ClickAS);
            //
            // btnServiceLicense
            //
            this.btnServiceLicense.AccessibleRole = AccessibleRole.PushButton;
            this.btnServiceLicense.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnServiceLicense.Image = RenvaTix.Properties.Resources.Application32;
            this.btnServiceLicense.ImageTextSpacing = 5;
            this.btnServiceLicense.Location = new Point(198, 9);
            this.btnServiceLicense.Name = "btnServiceLicense";
            this.btnServiceLicense.Padding = new Padding(0, 0, 5, 0);
            this.btnServiceLicense.Size = new Size(180, 62);
            this.btnServiceLicense.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnServiceLicense.TabIndex = 10;
            this.btnServiceLicense.Text = "%Lizenz";
            this.btnServiceLicense.Click += new EventHandler(this.btnServiceLicense_Click);
            //
            // btnServiceRestart
            //
            this.btnServiceRestart.AccessibleRole = AccessibleRole.PushButton;
            this.btnServiceRestart.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnServiceRestart.Image = RenvaTix.Properties.Resources.Application32;
            this.btnServiceRestart.ImageTextSpacing = 5;
            this.btnServiceRestart.Location = new Point(10, 9);
            this.btnServiceRestart.Name = "btnServiceRestart";
            this.btnServiceRestart.Padding = new Padding(0, 0, 5, 0);
            this.btnServiceRestart.Size = new Size(180, 62);
            this.btnServiceRestart.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnServiceRestart.TabIndex = 9;
            this.btnServiceRestart.Text = "%Neu starten";
            this.btnServiceRestart.Click += new EventHandler(this.btnServiceRestart_Click);
            //
            // stiService
            //
            this.stiService.AttachedControl = this.SuperTabControlPanel4;
            this.stiService.GlobalItem = false;
            this.stiService.Name = "stiService";
            this.stiService.Text = "dorvitec auditService";
            //
            // lblItem
            //
            this.lblItem.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblItem.Dock = DockStyle.Top;
            this.lblItem.Font = new Font("Microsoft Sans Serif", 11.25f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            this.lblItem.Image = RenvaTix.Properties.Resources.Application24;
            this.lblItem.ImageTextSpacing = 5;
            this.lblItem.Location = new Point(0, 0);
            this.lblItem.Margin = new Padding(2);
            this.lblItem.Name = "lblItem";
            this.lblItem.Size = new Size(576, 36);
            this.lblItem.TabIndex = 21;
            this.lblItem.Text = "%Wartung";
            //
            // stiAuditManager
            //
            this.stiAuditManager.AttachedControl = this.stiAuditService;
            this.stiAuditManager.GlobalItem = false;
            this.stiAuditManager.Name = "stiAuditManager";
            this.stiAuditManager.Text = "SuperTabItem1";
            //
            // stiAuditService
            //
            this.stiAuditService.Dock = DockStyle.Fill;
            this.stiAuditService.Location = new Point(0, 0);
            this.stiAuditService.Name = "stiAuditService";
            this.stiAuditService.Size = new Size(576, 25);
            this.stiAuditService.TabIndex = 0;
            this.stiAuditService.TabItem = this.stiAuditManager;
            //
            // frmMaintenance
            //
            this.AutoScaleDimensions = new SizeF(96f, 96f);
            this.AutoScaleMode = AutoScaleMode.Dpi;
            this.CancelButton = this.btnClose;
            this.ClientSize = new Size(576, 245);
            this.Controls.Add(this.tcTools);
            this.Controls.Add(this.PanelEx1);
            this.Controls.Add(this.lblItem);
            this.DoubleBuffered = true;
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmMaintenance";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "frmTools";
            this.FormClosing += new FormClosingEventHandler(this.frmMaintanance_FormClosing);
            this.PanelEx1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)this.tcTools).EndInit();
            this.tcTools.ResumeLayout(false);
            this.SuperTabControlPanel5.ResumeLayout(false);
            this.SuperTabControlPanel1.ResumeLayout(false);
            this.SuperTabControlPanel4.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Puts the cached service level into the tooltip template. The switch is enabled unless
        /// the cached value equals the localized unknown text that SetupControls stores when
        /// reading failed; null on either side is compared as an empty string.
        /// </summary>
        private void SetBtnSwitchLoglevelTooltip()
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            btnSwitchLoglevelAS.Tooltip = string.Format(PritaNex.Handler.LanguageHandler.AllText.ToolTips.T1_NLogLevel, msNLogLevelAS);
            btnSwitchLoglevelAS.Enabled = (msNLogLevelAS ?? "") != (PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_Unknown ?? "");
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }
        /// <summary>
        /// Same rule as SetBtnSwitchLoglevelTooltip, applied to the application's own level and
        /// btnSwitchLoglevelAM.
        /// </summary>
        private void SetBtnSwitchLoglevelAMTooltip()
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            btnSwitchLoglevelAM.Tooltip = string.Format(PritaNex.Handler.LanguageHandler.AllText.ToolTips.T1_NLogLevel, msNLogLevelAM);
            btnSwitchLoglevelAM.Enabled = (msNLogLevelAM ?? "") != (PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_Unknown ?? "");
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }
        /// <summary>
        /// Fills captions, icons and tooltips from the language handler and the engine's icon
        /// handler, then reads both log levels. It dereferences moAMEngine and moFrmMain, which is
        /// why ShowDialog stores them before calling it.
        /// </summary>
        private void SetupControls()
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            lblItem.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Maintenance;
            lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage("assessment_tools");
            Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");
            Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + lblItem.Text;

            btnClose.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Close;
            stiGeneral.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_General;
            stiService.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_DORVITEC_AS;

            btnProxyCredentials.Image = moAMEngine.AppHandler.IconHandler.GetImage("proxy-account");
            btnProxyCredentials.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_ProxyLogon + "...";
            // The proxy button is usable only when the proxy reports that it needs authentication;
            // btnProxyCredentials_Click can then switch web features on.
            btnProxyCredentials.Enabled = ProxyProvider.ProxyNeedsAuthentification;

            btnShowSystemConfig.Image = moAMEngine.AppHandler.IconHandler.GetImage("document_text");
            btnShowSystemConfig.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_SystemConfig + "...";

            btnLicensechangerequest.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_LicenseChange;
            btnLicensechangerequest.Image = moAMEngine.AppHandler.IconHandler.GetImage("license");
            btnLicensechangerequest.Tooltip = PritaNex.Handler.LanguageHandler.AllText.ToolTips.T_LicenseChangeRequest;

            btnServiceRestart.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RestartUC + "...";
            btnServiceRestart.Image = moAMEngine.AppHandler.IconHandler.GetImage("service_restart");
            btnServiceRestart.Tooltip = PritaNex.Handler.LanguageHandler.AllText.ToolTips.T_ServiceRestart;

            btnServiceLicense.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_License + "...";
            btnServiceLicense.Image = moAMEngine.AppHandler.IconHandler.GetImage("license_update");
            btnServiceLicense.Tooltip = PritaNex.Handler.LanguageHandler.AllText.ToolTips.T_NewServiceLicense;

            btnDownloadLogsAS.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_DownloadLogFiles + "...";
            btnDownloadLogsAS.Image = moAMEngine.AppHandler.IconHandler.GetImage("logfile_download");

            btnDeleteLogsAS.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_DeleteLogFiles;
            btnDeleteLogsAS.Image = moAMEngine.AppHandler.IconHandler.GetImage("logfile_delete");

            btnDownloadLogsAM.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_DownloadLogFiles + "...";
            btnDownloadLogsAM.Image = moAMEngine.AppHandler.IconHandler.GetImage("logfile_download");

            btnDeleteLogsAM.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_DeleteLogFiles;
            btnDeleteLogsAM.Image = moAMEngine.AppHandler.IconHandler.GetImage("logfile_delete");

            try
            {
                // Reads the minimum level of this application's NLog rule named "log". A blank
                // result falls back to the unknown text with only a debug entry. An exception also
                // falls back to the unknown text but is shown to the user, and setup then
                // continues instead of aborting.
                msNLogLevelAM = RenviVik.Logging.GetMinLogLevel("log");
                if (string.IsNullOrWhiteSpace(msNLogLevelAM))
                {
                    moLogger.Debug("SetupControls: Das LogLevel für die Regel 'log' konnte nicht ermittelt werden.");
                    msNLogLevelAM = PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_Unknown;
                }
            }
            catch (Exception e)
            {
                moLogger.Error("SetupControls: {0}", e);
                moFrmMain.HandleException(this, e);
                msNLogLevelAM = PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_Unknown;
            }
            btnSwitchLoglevelAM.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_SwitchNLogDebugLevel;
            btnSwitchLoglevelAM.Image = moAMEngine.AppHandler.IconHandler.GetImage("logfile_edit");
            SetBtnSwitchLoglevelAMTooltip();

            try
            {
                // Asks the engine for the service level in "get" mode with the flag false. On
                // failure the unknown text is cached, so the service switch button ends up
                // disabled rather than toggling from a stale value.
                msNLogLevelAS = moAMEngine.GetSetNLogDebugLevel("get", lnDebugLevel: false);
            }
            catch (Exception e)
            {
                moLogger.Error("SetupControls: {0}", e);
                moFrmMain.HandleException(this, e);
                msNLogLevelAS = PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_Unknown;
            }
            btnSwitchLoglevelAS.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_SwitchNLogDebugLevel;
            btnSwitchLoglevelAS.Image = moAMEngine.AppHandler.IconHandler.GetImage("logfile_edit");
            SetBtnSwitchLoglevelTooltip();
            // Download center is enabled only with web features on; a successful proxy login later
            // in the same session enables it directly.
            btnDownloadCenter.Enabled = moAMEngine.AppHandler.SystemSettings.EnableWebfeatures;
            btnDownloadCenter.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_DownloadCenter + "...";
            // Icon variant mirrors the main form's ShowUpdateOverlay flag; this_HideUpDateOverlay
            // later swaps back to the plain icon.
            if (moFrmMain.ShowUpdateOverlay == true)
                btnDownloadCenter.Image = moAMEngine.AppHandler.IconHandler.GetImage("arrow_download_ioverlay");
            else
                btnDownloadCenter.Image = moAMEngine.AppHandler.IconHandler.GetImage("arrow_download");
            btnDownloadCenter.Tooltip = PritaNex.Handler.LanguageHandler.AllText.ToolTips.T_Download;

            btnForum.Enabled = true;
            btnForum.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Forum;
            btnForum.Image = moAMEngine.AppHandler.IconHandler.GetImage("dorvitec");
            // The forum tooltip template receives Environment.NewLine as its first format
            // argument, so the line break is the platform's own.
            btnForum.Tooltip = string.Format(PritaNex.Handler.LanguageHandler.AllText.ToolTips.T_ForumLink, Environment.NewLine);

            btnTeamviewer.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RemoteSupport;
            btnTeamviewer.Image = moAMEngine.AppHandler.IconHandler.GetImage("teamviewer-icon");
            btnTeamviewer.Tooltip = PritaNex.Handler.LanguageHandler.AllText.ToolTips.T_RemoteSupport;

            btnManageOfficeTemplates.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_ManageOfficeTemplates + "...";
            btnManageOfficeTemplates.Image = moAMEngine.AppHandler.IconHandler.GetImage("office_templates");
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }
        /// <summary>
        /// Raised by this_HideUpDateOverlay after the local icon reset; the invoke is
        /// null-conditional, so with no subscribers nothing happens.
        /// </summary>
        internal delegate void HideUpdateOverlayEventHandler();
        internal event HideUpdateOverlayEventHandler HideUpdateOverlay;
        /// <summary>
        /// Callback from the download center when the update overlay should go away. It resets this
        /// form's download icon and then raises this form's HideUpdateOverlay so its own
        /// subscribers can do the same. Errors are reported, not rethrown, because it runs inside
        /// another form's event.
        /// </summary>
        internal void this_HideUpDateOverlay()
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            try
            {
                btnDownloadCenter.Image = moAMEngine.AppHandler.IconHandler.GetImage("arrow_download");
                HideUpdateOverlay?.Invoke();
            }
            catch (Exception e)
            {
                moLogger.Error("HideUpDateOverlay {0}", e);
                moFrmMain.HandleException(this, e);
            }
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Callers must use this overload instead of Form.ShowDialog. It stores engine and main
        /// form, seeds msDownloadFolder, runs SetupControls and only then shows the dialog modally
        /// with the main form as owner. The inherited overload skips all of this and leaves the
        /// handlers without their references.
        /// </summary>
        public DialogResult ShowDialog(AMEngine.Engine poEngine, frmMain poFrmMain)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            moAMEngine = poEngine;
            moFrmMain = poFrmMain;
            msDownloadFolder = moAMEngine.AppHandler.SystemSettings.ResolvedApplicationDownloadDir;
            SetupControls();
            RenviVik.Logging.TraceLeaveMethods(this, "");
            return base.ShowDialog(poFrmMain);
        }

        /// <summary>
        /// Gets the remote-support executable into a folder under %ProgramData% and starts it. With
        /// web features on it first tries a fresh download from UpdateBaseURL. Otherwise, or when
        /// that fails, it copies the configured local file if that file is newer. If no file exists
        /// afterwards, the button is disabled and a not-found error is reported.
        /// </summary>
        private void btnTeamviewer_Click(object sender, EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            try
            {
                Cursor.Current = Cursors.WaitCursor;
                // Only the file name of ResolvedRemoteSupport is kept and placed under the
                // expanded ProgramData folder. For example, a configured path ending in "\QS.exe"
                // targets "<ProgramData folder>\QS.exe" whatever directory it came from.
                string tvFile = Path.Combine(Environment.ExpandEnvironmentVariables(@"%ProgramData%\dorvitec"), Path.GetFileName(moAMEngine.AppHandler.SystemSettings.ResolvedRemoteSupport));
                bool lbDownloadDone = false;
                if (moAMEngine.AppHandler.SystemSettings.EnableWebfeatures == true)
                {
                    try
                    {
                        // Two-step delayed progress; the two NextProgressStep calls bracket the
                        // download.
                        PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Labels.T_DownloadTV + "...", "", pbDelayed: true, 2, this);
                        PritaNex.Handler.NextProgressStep("");
                        using (var loWebClient = new WebClient())
                        {
                            // Downloads to a ".download" sibling first, so a broken transfer never
                            // overwrites the existing executable.
                            loWebClient.DownloadFile(moAMEngine.AppHandler.SystemSettings.UpdateBaseURL + "/TeamViewerQS.exe", tvFile + ".download");
                        }
                        PritaNex.Handler.NextProgressStep("");
                        Thread.Sleep(1000);
                        var loFileInfo = new FileInfo(tvFile + ".download");
                        // A download is accepted only if it is larger than 1,000,000 bytes. A
                        // 50,000-byte result leaves lbDownloadDone false, so the local fallback
                        // below runs instead.
                        if (loFileInfo.Length > 1000000)
                        {
                            File.Copy(tvFile + ".download", tvFile, true);
                            lbDownloadDone = true;
                        }
                    }
                    catch (Exception exDownload)
                    {
                        // A failed download is only logged; the user sees an error only if no
                        // usable file exists once the fallback has run.
                        moLogger.Error("btnTeamviewer_Click: {0}", exDownload);
                    }
                    // The temporary file is removed and the progress closed whether or not the
                    // download worked, before the fallback check.
                    File.Delete(tvFile + ".download");
                    PritaNex.Handler.CloseProgress();
                }
                // Fallback copies ResolvedRemoteSupport over the target when the target is missing
                // or its write time is not later. Because the test is <=, equal timestamps also
                // trigger a copy.
                if (lbDownloadDone == false)
                {
                    string tvNewVersionFile = moAMEngine.AppHandler.SystemSettings.ResolvedRemoteSupport;
                    if (File.Exists(tvNewVersionFile))
                    {
                        var fiRemoteSupport = new FileInfo(tvFile);
                        var fiExeFile = new FileInfo(tvNewVersionFile);
                        if (!fiRemoteSupport.Exists || fiRemoteSupport.LastWriteTime <= fiExeFile.LastWriteTime)
                            File.Copy(tvNewVersionFile, tvFile, true);
                    }
                }
                // Starts the executable and then keeps a three-step progress on the UI thread for
                // about 4.8 seconds (two 2400 ms sleeps) while it launches.
                if (File.Exists(tvFile) == true)
                {
                    PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Labels.T_StartTV + "...", "", pbDelayed: true, 3, this);
                    Process.Start(tvFile);
                    PritaNex.Handler.NextProgressStep("");
                    Thread.Sleep(2400);
                    PritaNex.Handler.NextProgressStep("");
                    Thread.Sleep(2400);
                }
                else
                {
                    // Disables the button for the rest of this dialog session; the thrown
                    // not-found message is logged and passed to HandleException by the catch
                    // below.
                    btnTeamviewer.Enabled = false;
                    throw new Exception(string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Errors.T1_FileNotFound, tvFile));
                }
            }
            catch (Exception ex)
            {
                moLogger.Error(ex, "btnTeamviewer_Click: {0}", ex.Message);
                moFrmMain.HandleException(this, ex);
            }
            // Runs after both success and failure, so a progress opened in either branch is closed
            // here.
            PritaNex.Handler.CloseProgress();
            Cursor.Current = Cursors.Default;
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Opens the office-template dialog with engine, main form and this form as owner; failures
        /// are logged and passed to the main form.
        /// </summary>
        private void btnManageOfficeTemplates_Click(object sender, EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            try
            {
                var toFrmOfficeTemplatesCUDialog = new frmOfficeTemplatesCUDialog();
                toFrmOfficeTemplatesCUDialog.ShowDialog(moAMEngine, moFrmMain, this);
            }
            catch (Exception ex)
            {
                moLogger.Error("btnManageOfficeTemplates_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }
        /// <summary>
        /// Creates a new download center on every click. Assigning through the property moves the
        /// overlay subscription from the previous instance to the new one.
        /// </summary>
        private void btnDownloadCenter_Click(object sender, EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            try
            {
                moFrmDownloadCenter = new frmDownloadCenter(moAMEngine, moFrmMain, this);
                moFrmDownloadCenter.ShowDownloadCenter();
            }
            catch (Exception ex)
            {
                moLogger.Error("btnDownloadCenter_Click: {0}", ex);
                // Any exception whose message contains "407" is replaced by a fixed "407
                // UPDATENOTIFIER" exception for the main form's handler; the original is still
                // logged above.
                if (ex.Message.IndexOf("407") > -1)
                {
                    moFrmMain.HandleException(this, new Exception("407 UPDATENOTIFIER"));
                }
                else
                {
                    moFrmMain.HandleException(this, ex);
                }
            }
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Restores the header text to the maintenance title when the general tab is clicked.
        /// </summary>
        private void stiGeneral_Click(object sender, EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            try
            {
                lblItem.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Maintenance;
            }
            catch (Exception ex)
            {
                moLogger.Error("stiGeneral_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }
        /// <summary>
        /// Only traces entry and exit; closing is never cancelled here.
        /// </summary>
        private void frmMaintanance_FormClosing(object sender, FormClosingEventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }
        /// <summary>
        /// Opens the configured support-forum URL through the shell; the cursor is reset after the
        /// catch, so it is restored on failure too.
        /// </summary>
        private void btnForum_Click(object sender, EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            try
            {
                Cursor.Current = Cursors.WaitCursor;
                Process.Start(moAMEngine.AppHandler.SystemSettings.SupportForumUrl);
            }
            catch (Exception ex)
            {
                moLogger.Error("btnForum_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            Cursor.Current = Cursors.Default;
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// A password dialog, given the service label as its last argument, guards the restart;
        /// anything but OK skips the restart entirely.
        /// </summary>
        private void btnServiceRestart_Click(object sender, EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            var loFrmPassword = new frmPassword() { Title = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RestartUC, IconName = "service_restart" };
            if (loFrmPassword.ShowDialog(this, moFrmMain, moAMEngine, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Service) == DialogResult.OK)
            {
                try
                {
                    Cursor.Current = Cursors.WaitCursor;
                    moAMEngine.ServiceRestart();
                }
                catch (Exception ex)
                {
                    // Messages starting with "INF_" (any case) count as information: they are
                    // logged at Info level without the four-character prefix and shown through
                    // ErrorMsgDialog with the full message. Every other exception goes through
                    // HandleException.
                    if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
                    {
                        moLogger.Info("btnServiceRestart_Click: {0}", ex.Message.Substring(4));
                        moFrmMain.ErrorMsgDialog(moFrmMain, ex.Message);
                    }
                    else
                    {
                        moLogger.Error("btnServiceRestart_Click: {0}", ex);
                        moFrmMain.HandleException(this, ex);
                    }
                }
            }
            Cursor.Current = Cursors.Default;
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// After the password check, lets the user pick a service license file from the download
        /// directory and passes its path to ServiceLicense. Cancelling the file dialog does nothing
        /// further.
        /// </summary>
        private void btnServiceLicense_Click(object sender, EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            var loFrmPassword = new frmPassword() { Title = $"{PritaNex.Handler.LanguageHandler.AllText.Labels.T_License} {PritaNex.Handler.LanguageHandler.AllText.Labels.T_UpdateLC}", IconName = "license_update" };
            if (loFrmPassword.ShowDialog(this, moFrmMain, moAMEngine, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Service) == DialogResult.OK)
            {
                try
                {
                    using (var oOpenFileDlg = new OpenFileDialog())
                    {
                        oOpenFileDlg.InitialDirectory = moAMEngine.AppHandler.SystemSettings.ResolvedApplicationDownloadDir;
                        // The filter label joins the service name and the license label with "-",
                        // and only *.asal files are listed.
                        oOpenFileDlg.Filter = PritaNex.Handler.LanguageHandler.AllText.Labels.T_DORVITEC_AS + "-" + PritaNex.Handler.LanguageHandler.AllText.Labels.T_License + "|*.asal";
                        if (oOpenFileDlg.ShowDialog() == DialogResult.OK)
                        {
                            moAMEngine.ServiceLicense(oOpenFileDlg.FileName);
                        }
                    }
                }
                catch (Exception ex)
                {
                    moLogger.Error("btnServiceLicense_Click: {0}", ex);
                    moFrmMain.HandleException(this, ex);
                }
                PritaNex.Handler.CloseProgress();
            }
            Cursor.Current = Cursors.Default;
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// After the password check, saves the service's logs as a zip at a path the user chooses;
        /// the engine writes the file.
        /// </summary>
        private void btnDownloadLogsAS_Click(object sender, EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            var loFrmPassword = new frmPassword() { Title = PritaNex.Handler.LanguageHandler.AllText.Labels.T_DownloadLogFiles, IconName = "logfile_download" };
            if (loFrmPassword.ShowDialog(this, moFrmMain, moAMEngine, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Service) == DialogResult.OK)
            {
                try
                {
                    using (var oSaveFileDialog = new SaveFileDialog())
                    {
                        // The suggested name is "auditServiceLogs_", then the customer name with
                        // invalid file-name characters replaced by '_', an underscore, a timestamp
                        // of year, month, day, hour and minute, and ".zip".
                        oSaveFileDialog.FileName = $"auditServiceLogs_{moAMEngine.BindingCustomer.CleanInvalidFilenameChars('_')}_{DateTime.Now.ToString("yyyyMMddhhmm")}.zip";
                        oSaveFileDialog.InitialDirectory = moAMEngine.AppHandler.SystemSettings.ResolvedApplicationDownloadDir;
                        oSaveFileDialog.Filter = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Archive2 + "|*.zip";
                        if (oSaveFileDialog.ShowDialog() == DialogResult.OK)
                        {
                            Cursor.Current = Cursors.WaitCursor;
                            // Two-step progress: prepare, then the engine writes the zip to the
                            // chosen path. The 500 ms pause keeps the last step visible before the
                            // progress closes.
                            PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DownloadingLogfiles, $"{PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_PrepareUC}...", pbDelayed: true, 2, this);
                            PritaNex.Handler.NextProgressStep($"{PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DownloadingFile}...");
                            moAMEngine.ReceiveZippedLogFiles(oSaveFileDialog.FileName);
                            PritaNex.Handler.NextProgressStep($"{PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DownloadingFile}...");
                            Thread.Sleep(500);
                            PritaNex.Handler.CloseProgress();
                            Cursor.Current = Cursors.Default;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Same "INF_" rule as in btnServiceRestart_Click, with this form as the owner
                    // of the message dialog.
                    if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
                    {
                        moLogger.Info("btnDownloadLogsAS_Click: {0}", ex.Message.Substring(4));
                        moFrmMain.ErrorMsgDialog(this, ex.Message);
                    }
                    else
                    {
                        moLogger.Error("btnDownloadLogsAS_Click: {0}", ex);
                        moFrmMain.HandleException(this, ex);
                    }
                }
            }
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// After the password check, asks the engine to delete the service's log files; this
        /// handler shows no extra yes/no question.
        /// </summary>
        private void btnDeleteLogs_ClickAS(object sender, EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            var loFrmPassword = new frmPassword() { Title = PritaNex.Handler.LanguageHandler.AllText.Labels.T_DeleteLogFiles, IconName = "logfile_delete" };
            if (loFrmPassword.ShowDialog(this, moFrmMain, moAMEngine, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Service) == DialogResult.OK)
            {
                try
                {
                    moAMEngine.DeleteServiceLogFiles();
                }
                catch (Exception ex)
                {
                    if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
                    {
                        moLogger.Info("btnDeleteLogsAS_Click: {0}", ex.Message.Substring(4));
                        moFrmMain.ErrorMsgDialog(this, ex.Message);
                    }
                    else
                    {
                        moLogger.Error("btDeleteLogsAS_Click: {0}", ex);
                        moFrmMain.HandleException(this, ex);
                    }
                }
            }
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Toggles the level. In "set" mode it passes true when the cached level is "INFO" in any
        /// case and false otherwise, then caches whatever the engine returns. For example "Info"
        /// sends true and "DEBUG" sends false. The tooltip and enabled state are refreshed from the
        /// new value.
        /// </summary>
        private void btnSwitchLoglevelAS_Click(object sender, EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            var loFrmPassword = new frmPassword() { Title = PritaNex.Handler.LanguageHandler.AllText.Labels.T_SwitchNLogDebugLevel, IconName = "logfile_edit" };
            if (loFrmPassword.ShowDialog(this, moFrmMain, moAMEngine, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Service) == DialogResult.OK)
            {
                try
                {
                    msNLogLevelAS = moAMEngine.GetSetNLogDebugLevel("set", msNLogLevelAS.ToUpper() == "INFO");
                    SetBtnSwitchLoglevelTooltip();
                }
                catch (Exception ex)
                {
                    if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
                    {
                        moLogger.Info("btnSwitchLoglevelAS_Click: {0}", ex.Message.Substring(4));
                        moFrmMain.ErrorMsgDialog(this, ex.Message);
                    }
                    else
                    {
                        moLogger.Error("btnSwitchLoglevelAS_Click: {0}", ex);
                        moFrmMain.HandleException(this, ex);
                    }
                }
            }
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Builds a license-change form in RTF. For each licensed product and each vendor template
        /// it lists the logins that hold it now and adds blank "new" lines to fill in. The form is
        /// saved where the user chooses and then opened with its associated program.
        /// </summary>
        private void btnLicensechangerequest_Click(object sender, EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            using (var oSaveFileDialog = new SaveFileDialog())
            {
                try
                {
                    oSaveFileDialog.FileName = "dorvitec auditSuite - Lizenzänderungen.rtf";
                    oSaveFileDialog.InitialDirectory = msDownloadFolder;
                    oSaveFileDialog.Filter = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RTFile + "|*.rtf";
                    oSaveFileDialog.OverwritePrompt = true;
                    if (oSaveFileDialog.ShowDialog() == DialogResult.OK)
                    {
                        Cursor.Current = Cursors.WaitCursor;
                        // Remembers the chosen folder, so the next save from this dialog instance
                        // starts there.
                        msDownloadFolder = Path.GetDirectoryName(oSaveFileDialog.FileName);
                        // Templates are sorted by Description with ordinal comparison, so
                        // uppercase sorts before lowercase, e.g. "Zeta" before "alpha".
                        var
                            loVendortemplatesList = moAMEngine.DAOReadAllVendorTemplates().OrderBy(bi => bi.Description, StringComparer.Ordinal).ToList();
                        var
                            loUserList = moAMEngine.DAOReadAllUsers();
                        // Header: the customer name and title in bold, followed by a line break
                        // and a paragraph break.
                        string
                            lsRtf = (moAMEngine.BindingCustomer).ToBold() + " - Lizenzänderungen dorvitec auditSuite".ToBold() + "\\line\\par ";
                        lsRtf = lsRtf + "- dorvitec auditManager".ToBold() + ":\\par" + "Aktuell".ToBold() + " - bei Lizenzübertrag bitte durchstreichen:\\par ";
                        string
                            lsLicensedWinLogins = "";
                        // Each section collects logins as "login, " pieces. The check below strips
                        // the final separator, so "anna, ben, " becomes "anna, ben", and an empty
                        // collection writes " - " instead. Logins keep the order DAOReadAllUsers
                        // returns.
                        foreach (var c in loUserList)
                        {
                            if (c.LicenseAM)
                            {
                                lsLicensedWinLogins = lsLicensedWinLogins + c.WinLogin + ", ";
                            }
                        }
                        if (string.IsNullOrWhiteSpace(lsLicensedWinLogins))
                        {
                            lsRtf += " - \\line ";
                        }
                        else if (lsLicensedWinLogins.Substring(lsLicensedWinLogins.Length - 2, 2) == ", ")
                        {
                            // Only this first section closes its list with \par; every later
                            // section uses \line.
                            lsRtf = lsRtf + lsLicensedWinLogins.Substring(0, lsLicensedWinLogins.Length - 2) + "\\par ";
                        }
                        lsRtf = lsRtf + "Neu:".ToBold() + "\t\tName\t\t\t\tWinlogin\\par\\par\\par ";
                        lsRtf = lsRtf + "-- dorvitec auditManager-DKR-Addin".ToBold() + ":\\par Aktuell".ToBold() + " - bei Lizenzübertrag bitte durchstreichen:\\par ";
                        lsLicensedWinLogins = "";
                        foreach (var c in loUserList)
                        {
                            // The add-in sections ask the application license for each login
                            // instead of reading a flag on the user record.
                            if (PritaNex.Handler.ApplicationLicense.DKRisLicensed(c.WinLogin) == true)
                            {
                                lsLicensedWinLogins = lsLicensedWinLogins + c.WinLogin + ", ";
                            }
                        }
                        if (string.IsNullOrWhiteSpace(lsLicensedWinLogins))
                        {
                            lsRtf += " - \\line ";
                        }
                        else if (lsLicensedWinLogins.Substring(lsLicensedWinLogins.Length - 2, 2) == ", ")
                        {
                            lsRtf = lsRtf + lsLicensedWinLogins.Substring(0, lsLicensedWinLogins.Length - 2) + "\\line ";
                        }
                        lsRtf = lsRtf + "Neu:".ToBold() + "\t\tName\t\t\t\tWinlogin\\par\\par\\par ";
                        lsRtf = lsRtf + "-- dorvitec auditManager-Istzeiten-Addin".ToBold() + ":\\par Aktuell".ToBold() + " - bei Lizenzübertrag bitte durchstreichen:\\par ";
                        lsLicensedWinLogins = "";
                        foreach (var c in loUserList)
                        {
                            if (PritaNex.Handler.ApplicationLicense.TimeEntriesAreLicensed(c.WinLogin) == true)
                            {
                                lsLicensedWinLogins = lsLicensedWinLogins + c.WinLogin + ", ";
                            }
                        }
                        if (string.IsNullOrWhiteSpace(lsLicensedWinLogins))
                        {
                            lsRtf += " - \\line ";
                        }
                        else if (lsLicensedWinLogins.Substring(lsLicensedWinLogins.Length - 2, 2) == ", ")
                        {
                            lsRtf = lsRtf + lsLicensedWinLogins.Substring(0, lsLicensedWinLogins.Length - 2) + "\\line ";
                        }
                        lsRtf = lsRtf + "Neu:".ToBold() + "\t\tName\t\t\t\tWinlogin\\par\\par\\par ";
                        lsRtf = lsRtf + "-- dorvitec auditManager-Planungs-Addin".ToBold() + ":\\par Aktuell".ToBold() + " - bei Lizenzübertrag bitte durchstreichen:\\par ";
                        lsLicensedWinLogins = "";
                        foreach (var c in loUserList)
                        {
                            if (PritaNex.Handler.ApplicationLicense.PlanningIsLicensed(c.WinLogin) == true)
                            {
                                lsLicensedWinLogins = lsLicensedWinLogins + c.WinLogin + ", ";
                            }
                        }
                        if (string.IsNullOrWhiteSpace(lsLicensedWinLogins))
                        {
                            lsRtf += " - \\line ";
                        }
                        else if (lsLicensedWinLogins.Substring(lsLicensedWinLogins.Length - 2, 2) == ", ")
                        {
                            lsRtf = lsRtf + lsLicensedWinLogins.Substring(0, lsLicensedWinLogins.Length - 2) + "\\line ";
                        }
                        lsRtf = lsRtf + "Neu:".ToBold() + "\t\tName\t\t\t\tWinlogin\\par\\par\\par ";
                        // The editor section reads the LicenseAE flag on the user record, just as
                        // the first section reads LicenseAM.
                        lsRtf = lsRtf + "- dorvitec auditEditor".ToBold() + ":\\par" + "Aktuell".ToBold() + " - bei Lizenzübertrag bitte durchstreichen:\\par ";
                        lsLicensedWinLogins = "";
                        foreach (var c in loUserList)
                        {
                            if (c.LicenseAE)
                            {
                                lsLicensedWinLogins = lsLicensedWinLogins + c.WinLogin + ", ";
                            }
                        }
                        if (string.IsNullOrWhiteSpace(lsLicensedWinLogins))
                        {
                            lsRtf += " - \\line ";
                        }
                        else if (lsLicensedWinLogins.Substring(lsLicensedWinLogins.Length - 2, 2) == ", ")
                        {
                            lsRtf = lsRtf + lsLicensedWinLogins.Substring(0, lsLicensedWinLogins.Length - 2) + "\\line ";
                        }
                        lsRtf = lsRtf + "Neu:".ToBold() + "\t\tName\t\t\t\tWinlogin\\par\\par\\par ";
                        lsRtf = lsRtf + "- dorvitec Prüfungsvorlagen".ToBold() + ":\\par\\par ";
                        // One subsection per template. Each one reads its user assignments and
                        // resolves every user ID with a separate DAOReadUser call, so a template
                        // with N assignments costs N extra reads.
                        foreach (var c in loVendortemplatesList)
                        {
                            lsRtf = lsRtf + "-- ".ToBold() + c.Description.ToBold() + ":\\par ";
                            lsRtf = lsRtf + "Aktuell".ToBold() + " - bei Lizenzübertrag bitte durchstreichen:\\par ";
                            var
                                loVendortemplateUserList = moAMEngine.DAOReadVendortemplateUsers(c.ID);
                            lsLicensedWinLogins = "";
                            var
                                loLicensedWinLoginList = new List<string>();
                            foreach (var d in loVendortemplateUserList)
                            {
                                loLicensedWinLoginList.Add(moAMEngine.DAOReadUser(d.idUser).WinLogin);
                            }
                            // Unlike the product sections, template logins are sorted with the
                            // default string comparer before they are joined.
                            loLicensedWinLoginList.Sort();
                            foreach (var d in loLicensedWinLoginList)
                            {
                                lsLicensedWinLogins = lsLicensedWinLogins + d + ", ";
                            }
                            if (string.IsNullOrWhiteSpace(lsLicensedWinLogins))
                            {
                                lsRtf += " - \\line ";
                            }
                            else if (lsLicensedWinLogins.Substring(lsLicensedWinLogins.Length - 2, 2) == ", ")
                            {
                                lsRtf = lsRtf + lsLicensedWinLogins.Substring(0, lsLicensedWinLogins.Length - 2) + "\\line ";
                            }
                            lsRtf = lsRtf + "Neu:".ToBold() + "\t\tName\t\t\t\tWinlogin\\par\\par\\par ";
                        }
                        // The hidden rtb gets a Calibri 14 font, receives the converted string as
                        // its Rtf and writes it to the chosen path.
                        rtb.Font = new Font("Calibri", 14, FontStyle.Regular);
                        rtb.Rtf = lsRtf.ToRtf();
                        rtb.SaveFile(oSaveFileDialog.FileName);
                        // Opens the saved file with the shell's associated program.
                        Process.Start(oSaveFileDialog.FileName);
                    }
                }
                catch (Exception ex)
                {
                    moLogger.Error("btnLicensechangerequest_Click: {0}", ex);
                    moFrmMain.HandleException(this, ex);
                }
                Cursor.Current = Cursors.Default;
            }
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }

        private void btnProxyCredentials_Click(object sender, EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            try
            {
                Cursor.Current = Cursors.WaitCursor;
                // A fresh ProxyProvider is handed to the credentials dialog together with
                // BaseHandler.ProxyTestUrl as the test address.
                var loProxyProvider = new miteDex.ProxyProvider();
                var loFrmProxyCredentials = new RenvaTix.GUI.ModalForms.frmProxyCredentials();
                if (loFrmProxyCredentials.ShowProxyCredentialsDialog(loProxyProvider, new Uri(BaseHandler.ProxyTestUrl), moAMEngine, moFrmMain, this) == DialogResult.OK)
                {
                    moLogger.Debug("btnProxyCredentials_Click: Proxy sucessfull authenticated");
                    // On OK, web features are switched on in the engine's system settings and the
                    // download center button is enabled straight away, without reopening the
                    // dialog.
                    moAMEngine.AppHandler.SystemSettings.EnableWebfeatures = true;
                    btnDownloadCenter.Enabled = true;
                }
            }
            catch (Exception ex)
            {
                moLogger.Error("btnProxyCredentials_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }
        /// <summary>
        /// After a yes/no question, deletes the whole directory that holds the "auditManagerLog"
        /// file, recursively, including anything else stored there.
        /// </summary>
        private void btnDeleteLogsAM_Click(object sender, EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            try
            {
                // A directory that does not exist is raised as an error and reported through
                // HandleException.
                string lsLogDir = Path.GetDirectoryName(RenviVik.Logging.GetLogFilename("auditManagerLog"));
                if (!Directory.Exists(lsLogDir))
                    throw new Exception("Der Dateipfad zu dem LogZiel 'auditManagerLog' konnte nicht ermittelt werden.");
                if (moFrmMain.YesNoMsg(this, PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_DeleteLogFilesYN) == DialogResult.Yes)
                {
                    Directory.Delete(lsLogDir, true);
                    // Success is signalled by an "INF_" exception. The catch filters it out, so a
                    // successful delete is neither logged nor shown to the user.
                    throw new Exception("INF_" + "Die Logdateien wurden erfolgreich gelöscht.");
                }
            }
            catch (Exception ex)
            {
                if (ex.Message.Substring(0, 4).ToUpper() != "INF_")
                {
                    moLogger.Error("btnDeleteLogsAM_Click: {0}", ex);
                    moFrmMain.HandleException(this, ex);
                }
            }
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Toggles the application's rule "log". It passes true when the cached level is "INFO" in
        /// any case, caches the level SwitchLogLevel returns and refreshes the tooltip. No password
        /// is asked here.
        /// </summary>
        private void btnSwitchLoglevelAM_Click(object sender, EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            try
            {
                msNLogLevelAM = RenviVik.Logging.SwitchLogLevel("log", msNLogLevelAM.ToUpper() == "INFO");
                SetBtnSwitchLoglevelAMTooltip();
            }
            catch (Exception ex)
            {
                moLogger.Error("btnSwitchLoglevelAM_Click: {0}", ex);
                moFrmMain.HandleException(this, ex);
            }
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }
        /// <summary>
        /// Zips this application's *.log files into a user-chosen archive without a password check,
        /// using the same file-name pattern as btnDownloadLogsAS_Click but with the
        /// "auditManagerLogs_" prefix.
        /// </summary>
        private void btnDownloadLogsAM_Click(object sender, EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            using (var oSaveFileDialog = new SaveFileDialog())
            {
                try
                {
                    oSaveFileDialog.FileName = $"auditManagerLogs_{moAMEngine.BindingCustomer.CleanInvalidFilenameChars('_')}_{DateTime.Now.ToString("yyyyMMddhhmm")}.zip";
                    oSaveFileDialog.InitialDirectory = moAMEngine.AppHandler.SystemSettings.ResolvedApplicationDownloadDir;
                    oSaveFileDialog.Filter = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Archive2 + "|*.zip";
                    if (oSaveFileDialog.ShowDialog() == DialogResult.OK)
                    {
                        Cursor.Current = Cursors.WaitCursor;
                        PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DownloadingLogfiles, $"{PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_PrepareUC}...", pbDelayed: true, 2, this);
                        PritaNex.Handler.NextProgressStep($"{PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DownloadingFile}...");
                        string
                            lsLogDir = Path.GetDirectoryName(RenviVik.Logging.GetLogFilename("auditManagerLog"));
                        if (!Directory.Exists(lsLogDir))
                            throw new Exception("Der Dateipfad zum Log-Ziel 'auditManagerLog' konnte nicht ermittelt werden.");
                        ZipOutputStream
                            loZipOutputStream = null;
                        System.IO.MemoryStream
                            loZippedMemoryStream = new MemoryStream();
                        // The helper builds an archive of the "*.log" files in lsLogDir into
                        // loZippedMemoryStream with Zip64 enabled.
                        dorvitec.SharpZip.GetZippedMemoryStream(lsLogDir, loZippedMemoryStream, loZipOutputStream, "*.log", UseZip64.On);
                        using (FileStream fileStream = File.Create(oSaveFileDialog.FileName))
                        {
                            // Rewinds the memory stream, because writing the archive leaves it
                            // positioned at its end; without this the copy would write an empty
                            // file. File.Create above truncates an existing file, so a confirmed
                            // overwrite replaces it fully. The copy uses a 4096-byte buffer.
                            loZippedMemoryStream.Position = 0;
                            fileStream.Position = 0;
                            ICSharpCode.SharpZipLib.Core.StreamUtils.Copy(loZippedMemoryStream, fileStream, new byte[4096]);
                            fileStream.Close();
                        }
                        PritaNex.Handler.NextProgressStep($"{PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DownloadingFile}...");
                        Thread.Sleep(500);
                        PritaNex.Handler.CloseProgress();
                        Cursor.Current = Cursors.Default;
                    }
                }
                catch (Exception ex)
                {
                    moLogger.Error("btnDownloadLogsAM_Click: {0}", ex);
                    moFrmMain.HandleException(this, ex);
                }
            }
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Asks for a password with an empty context string instead of the service label, then
        /// opens SystemConfig.xml from the application startup directory in Notepad.
        /// </summary>
        private void btnShowSystemConfig_Click(object sender, EventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, "");
            var loFrmPassword = new frmPassword() { Title = PritaNex.Handler.LanguageHandler.AllText.Labels.T_SystemConfig, IconName = "document_text" };
            if (loFrmPassword.ShowDialog(this, moFrmMain, moAMEngine, "") == DialogResult.OK)
            {
                try
                {
                    Process.Start("notepad.exe", Path.Combine(PritaNex.Handler.ApplicationStartupDir, "SystemConfig.xml"));
                }
                catch (Exception ex)
                {
                    moLogger.Error("btnShowSystemConfig_Click: {0}", ex);
                    moFrmMain.HandleException(this, ex);
                }
            }
            RenviVik.Logging.TraceLeaveMethods(this, "");
        }
    }
}
