using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace RenvaTix.GUI.ModalForms
{
    partial class frmAssessmentCUDialog
    {
        private System.ComponentModel.IContainer components;
        internal PanelEx PanelEx1;
        internal ButtonX btnOK;
        internal ButtonX btnCancel;
        internal LabelX lblItem;
        internal DevComponents.DotNetBar.Controls.GroupPanel gpAssessmentInfo;
        internal PanelEx pnlName;
        internal LabelX lblName;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtName;
        internal PanelEx pnlSubject;
        internal LabelX lblSubject;
        internal DevComponents.DotNetBar.Controls.ComboBoxEx cboSubject;
        internal PanelEx pnlTemplate;
        internal LabelX lblTemplate;
        internal DevComponents.DotNetBar.Controls.ComboBoxEx cboTemplate;
        internal PanelEx pnlDescription;
        internal LabelX lblDescription;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtDescription;
        internal DevComponents.DotNetBar.Controls.GroupPanel gpTimeFrame;
        internal PanelEx pnlStart;
        internal LabelX lblStart;
        internal DevComponents.Editors.DateTimeAdv.DateTimeInput dtiStart;
        internal PanelEx pnlEnd;
        internal LabelX lblEnd;
        internal DevComponents.Editors.DateTimeAdv.DateTimeInput dtiEnd;
        internal DevComponents.DotNetBar.Controls.GroupPanel gpTools;
        internal ButtonX btnPermissions;
        internal ButtonX btnApplyDatasets;
        internal ButtonX btnClearContent;

        [System.Diagnostics.DebuggerNonUserCode]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components != null)
                {
                    components.Dispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            PanelEx1 = new PanelEx();
            btnOK = new ButtonX();
            btnCancel = new ButtonX();
            lblItem = new LabelX();
            gpAssessmentInfo = new DevComponents.DotNetBar.Controls.GroupPanel();
            pnlName = new PanelEx();
            lblName = new LabelX();
            txtName = new DevComponents.DotNetBar.Controls.TextBoxX();
            pnlSubject = new PanelEx();
            lblSubject = new LabelX();
            cboSubject = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            pnlTemplate = new PanelEx();
            lblTemplate = new LabelX();
            cboTemplate = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            pnlDescription = new PanelEx();
            lblDescription = new LabelX();
            txtDescription = new DevComponents.DotNetBar.Controls.TextBoxX();
            gpTimeFrame = new DevComponents.DotNetBar.Controls.GroupPanel();
            pnlStart = new PanelEx();
            lblStart = new LabelX();
            dtiStart = new DevComponents.Editors.DateTimeAdv.DateTimeInput();
            pnlEnd = new PanelEx();
            lblEnd = new LabelX();
            dtiEnd = new DevComponents.Editors.DateTimeAdv.DateTimeInput();
            gpTools = new DevComponents.DotNetBar.Controls.GroupPanel();
            btnPermissions = new ButtonX();
            btnApplyDatasets = new ButtonX();
            btnClearContent = new ButtonX();
            PanelEx1.SuspendLayout();
            gpAssessmentInfo.SuspendLayout();
            pnlName.SuspendLayout();
            pnlSubject.SuspendLayout();
            pnlTemplate.SuspendLayout();
            pnlDescription.SuspendLayout();
            gpTimeFrame.SuspendLayout();
            pnlStart.SuspendLayout();
            pnlEnd.SuspendLayout();
            gpTools.SuspendLayout();
            SuspendLayout();
            //
            // PanelEx1
            //
            PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
            PanelEx1.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            PanelEx1.Controls.Add(btnOK);
            PanelEx1.Controls.Add(btnCancel);
            PanelEx1.Dock = DockStyle.Bottom;
            PanelEx1.Name = "PanelEx1";
            PanelEx1.Size = new System.Drawing.Size(540, 33);
            PanelEx1.Style.Border = eBorderType.SingleLine;
            PanelEx1.TabIndex = 4;
            //
            // btnOK
            //
            btnOK.ColorTable = eButtonColor.OrangeWithBackground;
            btnOK.DialogResult = DialogResult.OK;
            btnOK.Dock = DockStyle.Right;
            btnOK.Name = "btnOK";
            btnOK.Size = new System.Drawing.Size(75, 33);
            btnOK.Style = eDotNetBarStyle.StyleManagerControlled;
            btnOK.TabIndex = 1;
            btnOK.Text = "%Erstellen";
            //
            // btnCancel
            //
            btnCancel.ColorTable = eButtonColor.OrangeWithBackground;
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.Dock = DockStyle.Right;
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new System.Drawing.Size(75, 33);
            btnCancel.Style = eDotNetBarStyle.StyleManagerControlled;
            btnCancel.TabIndex = 2;
            btnCancel.Text = "%Abbrechen";
            //
            // lblItem
            //
            lblItem.Dock = DockStyle.Top;
            lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            lblItem.ImageTextSpacing = 5;
            lblItem.Name = "lblItem";
            lblItem.Size = new System.Drawing.Size(540, 36);
            lblItem.TabIndex = 5;
            lblItem.Text = "%Prüfung bearbeiten";
            //
            // gpAssessmentInfo
            //
            gpAssessmentInfo.Controls.Add(pnlDescription);
            gpAssessmentInfo.Controls.Add(pnlTemplate);
            gpAssessmentInfo.Controls.Add(pnlSubject);
            gpAssessmentInfo.Controls.Add(pnlName);
            gpAssessmentInfo.Dock = DockStyle.Fill;
            gpAssessmentInfo.Name = "gpAssessmentInfo";
            gpAssessmentInfo.TabIndex = 0;
            gpAssessmentInfo.Text = "%Prüfungsinformationen";
            //
            // pnlName
            //
            pnlName.CanvasColor = System.Drawing.SystemColors.Control;
            pnlName.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            pnlName.Controls.Add(txtName);
            pnlName.Controls.Add(lblName);
            pnlName.Dock = DockStyle.Top;
            pnlName.Name = "pnlName";
            pnlName.Padding = new Padding(4);
            pnlName.Size = new System.Drawing.Size(520, 30);
            pnlName.TabIndex = 0;
            txtName.BackColor = System.Drawing.Color.White;
            txtName.Border.Class = "TextBoxBorder";
            txtName.Dock = DockStyle.Fill;
            txtName.ForeColor = System.Drawing.Color.Black;
            txtName.Name = "txtName";
            txtName.PreventEnterBeep = true;
            txtName.TabIndex = 0;
            lblName.Dock = DockStyle.Left;
            lblName.Name = "lblName";
            lblName.Size = new System.Drawing.Size(110, 21);
            lblName.TabIndex = 9;
            lblName.Text = "%Name:";
            //
            // pnlSubject
            //
            pnlSubject.CanvasColor = System.Drawing.SystemColors.Control;
            pnlSubject.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            pnlSubject.Controls.Add(cboSubject);
            pnlSubject.Controls.Add(lblSubject);
            pnlSubject.Dock = DockStyle.Top;
            pnlSubject.Name = "pnlSubject";
            pnlSubject.Padding = new Padding(4);
            pnlSubject.Size = new System.Drawing.Size(520, 30);
            pnlSubject.TabIndex = 1;
            cboSubject.Dock = DockStyle.Fill;
            cboSubject.DropDownStyle = ComboBoxStyle.DropDownList;
            cboSubject.FormattingEnabled = true;
            cboSubject.Name = "cboSubject";
            cboSubject.Style = eDotNetBarStyle.StyleManagerControlled;
            cboSubject.TabIndex = 0;
            lblSubject.Dock = DockStyle.Left;
            lblSubject.Name = "lblSubject";
            lblSubject.Size = new System.Drawing.Size(110, 21);
            lblSubject.TabIndex = 9;
            lblSubject.Text = "%Gegenstand:";
            //
            // pnlTemplate
            //
            pnlTemplate.CanvasColor = System.Drawing.SystemColors.Control;
            pnlTemplate.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            pnlTemplate.Controls.Add(cboTemplate);
            pnlTemplate.Controls.Add(lblTemplate);
            pnlTemplate.Dock = DockStyle.Top;
            pnlTemplate.Name = "pnlTemplate";
            pnlTemplate.Padding = new Padding(4);
            pnlTemplate.Size = new System.Drawing.Size(520, 30);
            pnlTemplate.TabIndex = 2;
            cboTemplate.Dock = DockStyle.Fill;
            cboTemplate.DropDownStyle = ComboBoxStyle.DropDownList;
            cboTemplate.FormattingEnabled = true;
            cboTemplate.Name = "cboTemplate";
            cboTemplate.Style = eDotNetBarStyle.StyleManagerControlled;
            cboTemplate.TabIndex = 0;
            lblTemplate.Dock = DockStyle.Left;
            lblTemplate.Name = "lblTemplate";
            lblTemplate.Size = new System.Drawing.Size(110, 21);
            lblTemplate.TabIndex = 9;
            lblTemplate.Text = "%Prüfungsvorlage:";
            //
            // pnlDescription
            //
            pnlDescription.CanvasColor = System.Drawing.SystemColors.Control;
            pnlDescription.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            pnlDescription.Controls.Add(txtDescription);
            pnlDescription.Controls.Add(lblDescription);
            pnlDescription.Dock = DockStyle.Fill;
            pnlDescription.Name = "pnlDescription";
            pnlDescription.Padding = new Padding(4);
            pnlDescription.TabIndex = 3;
            txtDescription.BackColor = System.Drawing.Color.White;
            txtDescription.Border.Class = "TextBoxBorder";
            txtDescription.Dock = DockStyle.Fill;
            txtDescription.ForeColor = System.Drawing.Color.Black;
            txtDescription.Multiline = true;
            txtDescription.Name = "txtDescription";
            txtDescription.ScrollBars = ScrollBars.Vertical;
            txtDescription.TabIndex = 0;
            lblDescription.Dock = DockStyle.Left;
            lblDescription.Name = "lblDescription";
            lblDescription.Size = new System.Drawing.Size(110, 21);
            lblDescription.TabIndex = 9;
            lblDescription.Text = "%Beschreibung:";
            lblDescription.TextAlign = System.Drawing.ContentAlignment.TopLeft;
            //
            // gpTimeFrame
            //
            gpTimeFrame.Controls.Add(pnlEnd);
            gpTimeFrame.Controls.Add(pnlStart);
            gpTimeFrame.Dock = DockStyle.Bottom;
            gpTimeFrame.Name = "gpTimeFrame";
            gpTimeFrame.Size = new System.Drawing.Size(540, 52);
            gpTimeFrame.TabIndex = 1;
            gpTimeFrame.Text = "%Zeitraum";
            pnlStart.CanvasColor = System.Drawing.SystemColors.Control;
            pnlStart.Controls.Add(dtiStart);
            pnlStart.Controls.Add(lblStart);
            pnlStart.Dock = DockStyle.Left;
            pnlStart.Name = "pnlStart";
            pnlStart.Padding = new Padding(4);
            pnlStart.Size = new System.Drawing.Size(250, 30);
            pnlStart.TabIndex = 0;
            dtiStart.Dock = DockStyle.Fill;
            dtiStart.Format = DevComponents.Editors.eDateTimePickerFormat.Short;
            dtiStart.Name = "dtiStart";
            dtiStart.TabIndex = 0;
            lblStart.Dock = DockStyle.Left;
            lblStart.Name = "lblStart";
            lblStart.Size = new System.Drawing.Size(60, 21);
            lblStart.TabIndex = 9;
            lblStart.Text = "%Start:";
            pnlEnd.CanvasColor = System.Drawing.SystemColors.Control;
            pnlEnd.Controls.Add(dtiEnd);
            pnlEnd.Controls.Add(lblEnd);
            pnlEnd.Dock = DockStyle.Left;
            pnlEnd.Name = "pnlEnd";
            pnlEnd.Padding = new Padding(4);
            pnlEnd.Size = new System.Drawing.Size(250, 30);
            pnlEnd.TabIndex = 1;
            dtiEnd.Dock = DockStyle.Fill;
            dtiEnd.Format = DevComponents.Editors.eDateTimePickerFormat.Short;
            dtiEnd.Name = "dtiEnd";
            dtiEnd.TabIndex = 0;
            lblEnd.Dock = DockStyle.Left;
            lblEnd.Name = "lblEnd";
            lblEnd.Size = new System.Drawing.Size(60, 21);
            lblEnd.TabIndex = 9;
            lblEnd.Text = "%Ende:";
            //
            // gpTools
            //
            gpTools.Controls.Add(btnClearContent);
            gpTools.Controls.Add(btnApplyDatasets);
            gpTools.Controls.Add(btnPermissions);
            gpTools.Dock = DockStyle.Bottom;
            gpTools.Name = "gpTools";
            gpTools.Size = new System.Drawing.Size(540, 52);
            gpTools.TabIndex = 2;
            gpTools.Text = "%Tools";
            btnPermissions.Dock = DockStyle.Left;
            btnPermissions.Name = "btnPermissions";
            btnPermissions.Size = new System.Drawing.Size(175, 30);
            btnPermissions.TabIndex = 0;
            btnPermissions.Text = "%Berechtigungen bearbeiten...";
            btnPermissions.TextImageRelation = TextImageRelation.ImageBeforeText;
            btnPermissions.Click += new System.EventHandler(btnPermissions_Click);
            btnApplyDatasets.Dock = DockStyle.Left;
            btnApplyDatasets.Name = "btnApplyDatasets";
            btnApplyDatasets.Size = new System.Drawing.Size(175, 30);
            btnApplyDatasets.TabIndex = 1;
            btnApplyDatasets.Text = "%Datensets importieren...";
            btnApplyDatasets.TextImageRelation = TextImageRelation.ImageBeforeText;
            btnApplyDatasets.Click += new System.EventHandler(btnApplyDatasets_Click);
            btnClearContent.Dock = DockStyle.Left;
            btnClearContent.Name = "btnClearContent";
            btnClearContent.Size = new System.Drawing.Size(175, 30);
            btnClearContent.TabIndex = 2;
            btnClearContent.Text = "%Inhalte zurücksetzen...";
            btnClearContent.TextImageRelation = TextImageRelation.ImageBeforeText;
            btnClearContent.Click += new System.EventHandler(btnClearContent_Click);
            //
            // frmAssessmentCUDialog
            //
            AutoScaleDimensions = new System.Drawing.SizeF(96f, 96f);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnCancel;
            ClientSize = new System.Drawing.Size(540, 400);
            Controls.Add(gpAssessmentInfo);
            Controls.Add(gpTimeFrame);
            Controls.Add(gpTools);
            Controls.Add(lblItem);
            Controls.Add(PanelEx1);
            DoubleBuffered = true;
            MaximizeBox = false;
            MinimizeBox = false;
            MinimumSize = new System.Drawing.Size(556, 380);
            Name = "frmAssessmentCUDialog";
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = "frmAssessmentCUDialog";
            FormClosing += new FormClosingEventHandler(frmAssessmentCUDialog_FormClosing);
            Shown += new System.EventHandler(frmAssessmentCUDialog_Shown);
            PanelEx1.ResumeLayout(false);
            gpAssessmentInfo.ResumeLayout(false);
            pnlName.ResumeLayout(false);
            pnlSubject.ResumeLayout(false);
            pnlTemplate.ResumeLayout(false);
            pnlDescription.ResumeLayout(false);
            gpTimeFrame.ResumeLayout(false);
            pnlStart.ResumeLayout(false);
            pnlEnd.ResumeLayout(false);
            gpTools.ResumeLayout(false);
            ResumeLayout(false);
        }
    }
}
