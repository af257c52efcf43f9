using DevComponents.DotNetBar;
using System;
using System.Windows.Forms;

#if PRITANEX
namespace PritaNex.GUI.Dialogs
#else
namespace TorroBex.GUI.Dialogs
#endif
{
    /// <summary>
    /// A borderless window with no taskbar entry, shown modeless over its owner while work runs on
    /// the UI thread.
    /// </summary>
    public class FormProgressInfo : Office2007Form
    {
        //Das Formular wird beim Speichern und Öffnen für WinWCC-Dateien angezeigt
        //Es soll dem Anwender zeigen, dass die App noch arbeitet, auch wenn sich optisch nichts tut

        #region "Interface internals"
        private System.ComponentModel.IContainer components;
        internal global::DevComponents.DotNetBar.Controls.ProgressBarX pgProgress;
        internal global::DevComponents.DotNetBar.LabelX lblTitle;
        internal global::DevComponents.DotNetBar.LabelX lblDetails;
        internal global::DevComponents.DotNetBar.PanelEx PanelEx1;

        //UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
        //lokale Variablen
        private int miMaxSteps;
        private int miCurrentStep;
        private IWin32Window moFormOwner;

        [System.Diagnostics.DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try {
                if (disposing && components != null) {
                    components.Dispose();
                }
            }
            finally {
                base.Dispose(disposing);
            }
        }

        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            pgProgress = new DevComponents.DotNetBar.Controls.ProgressBarX();
            lblTitle = new DevComponents.DotNetBar.LabelX();
            lblDetails = new DevComponents.DotNetBar.LabelX();
            PanelEx1 = new DevComponents.DotNetBar.PanelEx();
            PanelEx1.SuspendLayout();
            SuspendLayout();
            //
            //pgProgress
            //
            this.pgProgress.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.pgProgress.Dock = System.Windows.Forms.DockStyle.Top;
            this.pgProgress.FocusCuesEnabled = false;
            this.pgProgress.Location = new System.Drawing.Point(10, 35);
            this.pgProgress.Name = "pgProgress";
            this.pgProgress.Size = new System.Drawing.Size(497, 31);
            this.pgProgress.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.pgProgress.TabIndex = 1;
            //
            //lblTitle
            //
            this.lblTitle.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblTitle.Dock = System.Windows.Forms.DockStyle.Top;
            this.lblTitle.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, Convert.ToByte(0));
            this.lblTitle.Location = new System.Drawing.Point(10, 10);
            this.lblTitle.Name = "lblTitle";
            this.lblTitle.Size = new System.Drawing.Size(497, 25);
            this.lblTitle.TabIndex = 2;
            this.lblTitle.Text = "Projekt öffnen";
            //
            //lblDetails
            //
            this.lblDetails.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblDetails.Dock = System.Windows.Forms.DockStyle.Top;
            this.lblDetails.Font = new System.Drawing.Font("Microsoft Sans Serif", 9f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, Convert.ToByte(0));
            this.lblDetails.Location = new System.Drawing.Point(10, 66);
            this.lblDetails.Name = "lblDetails";
            this.lblDetails.Size = new System.Drawing.Size(497, 24);
            this.lblDetails.TabIndex = 3;
            this.lblDetails.Text = "Daten werden geladen...";
            //
            //PanelEx1
            //
            this.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx1.Controls.Add(this.lblDetails);
            this.PanelEx1.Controls.Add(this.pgProgress);
            this.PanelEx1.Controls.Add(this.lblTitle);
            this.PanelEx1.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.PanelEx1.Location = new System.Drawing.Point(0, 0);
            this.PanelEx1.Name = "PanelEx1";
            this.PanelEx1.Padding = new System.Windows.Forms.Padding(10);
            this.PanelEx1.Size = new System.Drawing.Size(517, 107);
            //
            //
            //
            this.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
            this.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx1.Style.GradientAngle = 90;
            this.PanelEx1.TabIndex = 4;
            //FormProgressInfo
            //
            AutoScaleDimensions = new System.Drawing.SizeF(96f, 96f);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            ClientSize = new System.Drawing.Size(517, 107);
            ControlBox = false;
            Controls.Add(this.PanelEx1);
            DoubleBuffered = true;
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "FormProgressInfo";
            ShowIcon = false;
            ShowInTaskbar = false;
            Text = "Fortschritt";
            this.PanelEx1.ResumeLayout(false);
            ResumeLayout(false);
        }
        #endregion

        public FormProgressInfo(Form poOwner)
        {
            InitializeComponent();
            moFormOwner = poOwner;
        }

        /// <summary>
        /// PritaNex's Handler creates the form without an owner and hands the owner to
        /// ShowProgress instead.
        /// </summary>
        public FormProgressInfo() : this(null)
        {
        }

        public int ProgressSteps
        {
            get { return miMaxSteps; }
            set { miMaxSteps = value; }
        }

        public string ProgressText
        {
            get { return lblTitle.Text; }
            set { lblTitle.Text = value; }
        }

        public string ProgressDetailText
        {
            get { return lblDetails.Text; }
            set { lblDetails.Text = value; }
        }

      
        /// <summary>
        /// CenterScreen only takes effect before the first Show. Later calls just repaint.
        /// </summary>
        public void ShowProgress()
        {
            //Fenster im Vordergrund und nicht auf der App zentrieren
            StartPosition = FormStartPosition.CenterScreen;
            if (this.Visible == false) {
                // Shown modeless with an owner, so it stays above that window while the caller
                // keeps running.
                Show(moFormOwner);
            }
            //Sofort und nicht im nächsten Nachrichtenzyklus
            Update();
        }

        /// <summary>
        /// The owner given here is used when the form is first shown.
        /// </summary>
        public void ShowProgress(IWin32Window poOwner)
        {
            moFormOwner = poOwner;
            ShowProgress();
        }

        /// <summary>
        /// Sets the bar directly and leaves the step counter unchanged.
        /// </summary>
        public void UpdateProgress(string psDetailText, int piProgress)
        {
            lblDetails.Text = psDetailText;
            pgProgress.Value = piProgress;
            //Sofort und nicht im nächsten Nachrichtenzyklus
            Update();
        }

        /// <summary>
        /// Each step gives round(100 / max * step), e.g. 3 steps give 33, 67, 100. When the step
        /// count is 0 or has been reached, the value stays as it is.
        /// </summary>
        public void NextProgressStep()
        {
            if (miCurrentStep < miMaxSteps) {
                miCurrentStep += 1;
                pgProgress.Value = Convert.ToInt32(Math.Round(100d / miMaxSteps * miCurrentStep));
            }
            //Sofort und nicht im nächsten Nachrichtenzyklus
            Update();
            Refresh();
        }

        /// <summary>
        /// Jumps to 100 only while steps remain. The step counter itself is not advanced.
        /// </summary>
        public void CompleteProgress()
        {
            if (miCurrentStep < miMaxSteps) {
                pgProgress.Value = 100;
            }
            Update();
        }
    }

}
