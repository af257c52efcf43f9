using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace RenvaTix.GUI.ModalForms
{
    partial class frmCustomAppointment
    {
        private System.ComponentModel.IContainer components;
        internal PanelEx PanelEx1;
        internal ButtonX btnOK;
        internal ButtonX btnCancel;
        internal ButtonX btnRecurrence;
        internal LabelX lblItem;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtDescription;
        internal PanelEx pnlSubject;
        internal LabelX lblSubject;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtSubject;
        internal PanelEx pnlLocation;
        internal DevComponents.DotNetBar.Controls.ComboBoxEx cboLabel;
        internal LabelX lblLabel;
        internal LabelX lblLocation;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtLocation;
        internal PanelEx pnlStart;
        internal LabelX lblStart;
        internal DevComponents.Editors.DateTimeAdv.DateTimeInput dtiStart;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtStartTime;
        internal DevComponents.DotNetBar.Controls.CheckBoxX chkAllDay;
        internal PanelEx pnlEnd;
        internal LabelX lblEnd;
        internal DevComponents.Editors.DateTimeAdv.DateTimeInput dtiEnd;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtEndTime;
        internal PanelEx pnlReminder;
        internal DevComponents.DotNetBar.Controls.CheckBoxX chkReminder;
        internal DevComponents.Editors.DoubleInput diReminder;
        internal LabelX lblReminderUnit;
        internal PanelEx pnlParticipants;
        internal ButtonX btnParticipants;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtParticipants;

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
            btnRecurrence = new ButtonX();
            lblItem = new LabelX();
            txtDescription = new DevComponents.DotNetBar.Controls.TextBoxX();
            pnlSubject = new PanelEx();
            lblSubject = new LabelX();
            txtSubject = new DevComponents.DotNetBar.Controls.TextBoxX();
            pnlLocation = new PanelEx();
            cboLabel = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            lblLabel = new LabelX();
            lblLocation = new LabelX();
            txtLocation = new DevComponents.DotNetBar.Controls.TextBoxX();
            pnlStart = new PanelEx();
            lblStart = new LabelX();
            dtiStart = new DevComponents.Editors.DateTimeAdv.DateTimeInput();
            txtStartTime = new DevComponents.DotNetBar.Controls.TextBoxX();
            chkAllDay = new DevComponents.DotNetBar.Controls.CheckBoxX();
            pnlEnd = new PanelEx();
            lblEnd = new LabelX();
            dtiEnd = new DevComponents.Editors.DateTimeAdv.DateTimeInput();
            txtEndTime = new DevComponents.DotNetBar.Controls.TextBoxX();
            pnlReminder = new PanelEx();
            chkReminder = new DevComponents.DotNetBar.Controls.CheckBoxX();
            diReminder = new DevComponents.Editors.DoubleInput();
            lblReminderUnit = new LabelX();
            pnlParticipants = new PanelEx();
            btnParticipants = new ButtonX();
            txtParticipants = new DevComponents.DotNetBar.Controls.TextBoxX();
            PanelEx1.SuspendLayout();
            pnlSubject.SuspendLayout();
            pnlLocation.SuspendLayout();
            pnlStart.SuspendLayout();
            pnlEnd.SuspendLayout();
            pnlReminder.SuspendLayout();
            pnlParticipants.SuspendLayout();
            SuspendLayout();
            //
            // PanelEx1
            //
            PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
            PanelEx1.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            PanelEx1.Controls.Add(btnRecurrence);
            PanelEx1.Controls.Add(btnOK);
            PanelEx1.Controls.Add(btnCancel);
            PanelEx1.Dock = DockStyle.Bottom;
            PanelEx1.Name = "PanelEx1";
            PanelEx1.Size = new System.Drawing.Size(560, 33);
            PanelEx1.Style.Border = eBorderType.SingleLine;
            PanelEx1.TabIndex = 8;
            btnOK.ColorTable = eButtonColor.OrangeWithBackground;
            btnOK.DialogResult = DialogResult.OK;
            btnOK.Dock = DockStyle.Right;
            btnOK.Name = "btnOK";
            btnOK.Size = new System.Drawing.Size(75, 33);
            btnOK.Style = eDotNetBarStyle.StyleManagerControlled;
            btnOK.TabIndex = 1;
            btnOK.Text = "%Speichern";
            btnCancel.ColorTable = eButtonColor.OrangeWithBackground;
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.Dock = DockStyle.Right;
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new System.Drawing.Size(75, 33);
            btnCancel.Style = eDotNetBarStyle.StyleManagerControlled;
            btnCancel.TabIndex = 2;
            btnCancel.Text = "%Abbrechen";
            btnRecurrence.ColorTable = eButtonColor.OrangeWithBackground;
            btnRecurrence.Dock = DockStyle.Left;
            btnRecurrence.Name = "btnRecurrence";
            btnRecurrence.Size = new System.Drawing.Size(160, 33);
            btnRecurrence.Style = eDotNetBarStyle.StyleManagerControlled;
            btnRecurrence.TabIndex = 0;
            btnRecurrence.Text = "%Terminserie bearbeiten...";
            btnRecurrence.Click += new System.EventHandler(btnRecurrence_Click);
            //
            // lblItem
            //
            lblItem.Dock = DockStyle.Top;
            lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            lblItem.ImageTextSpacing = 5;
            lblItem.Name = "lblItem";
            lblItem.Size = new System.Drawing.Size(560, 36);
            lblItem.TabIndex = 9;
            lblItem.Text = "%Termin bearbeiten";
            //
            // pnlSubject
            //
            pnlSubject.CanvasColor = System.Drawing.SystemColors.Control;
            pnlSubject.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            pnlSubject.Controls.Add(txtSubject);
            pnlSubject.Controls.Add(lblSubject);
            pnlSubject.Dock = DockStyle.Top;
            pnlSubject.Name = "pnlSubject";
            pnlSubject.Padding = new Padding(4);
            pnlSubject.Size = new System.Drawing.Size(560, 30);
            pnlSubject.TabIndex = 0;
            lblSubject.Dock = DockStyle.Left;
            lblSubject.Name = "lblSubject";
            lblSubject.Size = new System.Drawing.Size(90, 22);
            lblSubject.TabIndex = 0;
            lblSubject.Text = "%Betreff:";
            txtSubject.Dock = DockStyle.Fill;
            txtSubject.Name = "txtSubject";
            txtSubject.TabIndex = 1;
            txtSubject.Border.Class = "TextBoxBorder";
            txtSubject.PreventEnterBeep = true;
            //
            // pnlLocation
            //
            pnlLocation.CanvasColor = System.Drawing.SystemColors.Control;
            pnlLocation.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            pnlLocation.Controls.Add(txtLocation);
            pnlLocation.Controls.Add(lblLocation);
            pnlLocation.Controls.Add(lblLabel);
            pnlLocation.Controls.Add(cboLabel);
            pnlLocation.Dock = DockStyle.Top;
            pnlLocation.Name = "pnlLocation";
            pnlLocation.Padding = new Padding(4);
            pnlLocation.Size = new System.Drawing.Size(560, 30);
            pnlLocation.TabIndex = 1;
            cboLabel.Dock = DockStyle.Right;
            cboLabel.Name = "cboLabel";
            cboLabel.Size = new System.Drawing.Size(160, 22);
            cboLabel.TabIndex = 0;
            cboLabel.DropDownStyle = ComboBoxStyle.DropDownList;
            lblLabel.Dock = DockStyle.Right;
            lblLabel.Name = "lblLabel";
            lblLabel.Size = new System.Drawing.Size(80, 22);
            lblLabel.TabIndex = 1;
            lblLabel.Text = "%Bezeichnung:";
            lblLocation.Dock = DockStyle.Left;
            lblLocation.Name = "lblLocation";
            lblLocation.Size = new System.Drawing.Size(90, 22);
            lblLocation.TabIndex = 2;
            lblLocation.Text = "%Ort:";
            txtLocation.Dock = DockStyle.Fill;
            txtLocation.Name = "txtLocation";
            txtLocation.TabIndex = 3;
            txtLocation.Border.Class = "TextBoxBorder";
            txtLocation.PreventEnterBeep = true;
            //
            // pnlStart
            //
            pnlStart.CanvasColor = System.Drawing.SystemColors.Control;
            pnlStart.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            pnlStart.Controls.Add(chkAllDay);
            pnlStart.Controls.Add(txtStartTime);
            pnlStart.Controls.Add(dtiStart);
            pnlStart.Controls.Add(lblStart);
            pnlStart.Dock = DockStyle.Top;
            pnlStart.Name = "pnlStart";
            pnlStart.Padding = new Padding(4);
            pnlStart.Size = new System.Drawing.Size(560, 30);
            pnlStart.TabIndex = 2;
            lblStart.Dock = DockStyle.Left;
            lblStart.Name = "lblStart";
            lblStart.Size = new System.Drawing.Size(90, 22);
            lblStart.TabIndex = 0;
            lblStart.Text = "%Start:";
            dtiStart.Dock = DockStyle.Left;
            dtiStart.Name = "dtiStart";
            dtiStart.Size = new System.Drawing.Size(130, 22);
            dtiStart.TabIndex = 1;
            dtiStart.Format = DevComponents.Editors.eDateTimePickerFormat.Short;
            txtStartTime.Dock = DockStyle.Left;
            txtStartTime.Name = "txtStartTime";
            txtStartTime.Size = new System.Drawing.Size(60, 22);
            txtStartTime.TabIndex = 2;
            txtStartTime.Border.Class = "TextBoxBorder";
            txtStartTime.PreventEnterBeep = true;
            chkAllDay.Dock = DockStyle.Fill;
            chkAllDay.Name = "chkAllDay";
            chkAllDay.TabIndex = 3;
            chkAllDay.Text = "%Ganztägig";
            chkAllDay.CheckedChanged += new System.EventHandler(chkAllDay_CheckedChanged);
            //
            // pnlEnd
            //
            pnlEnd.CanvasColor = System.Drawing.SystemColors.Control;
            pnlEnd.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            pnlEnd.Controls.Add(txtEndTime);
            pnlEnd.Controls.Add(dtiEnd);
            pnlEnd.Controls.Add(lblEnd);
            pnlEnd.Dock = DockStyle.Top;
            pnlEnd.Name = "pnlEnd";
            pnlEnd.Padding = new Padding(4);
            pnlEnd.Size = new System.Drawing.Size(560, 30);
            pnlEnd.TabIndex = 3;
            lblEnd.Dock = DockStyle.Left;
            lblEnd.Name = "lblEnd";
            lblEnd.Size = new System.Drawing.Size(90, 22);
            lblEnd.TabIndex = 0;
            lblEnd.Text = "%Ende:";
            dtiEnd.Dock = DockStyle.Left;
            dtiEnd.Name = "dtiEnd";
            dtiEnd.Size = new System.Drawing.Size(130, 22);
            dtiEnd.TabIndex = 1;
            dtiEnd.Format = DevComponents.Editors.eDateTimePickerFormat.Short;
            txtEndTime.Dock = DockStyle.Left;
            txtEndTime.Name = "txtEndTime";
            txtEndTime.Size = new System.Drawing.Size(60, 22);
            txtEndTime.TabIndex = 2;
            txtEndTime.Border.Class = "TextBoxBorder";
            txtEndTime.PreventEnterBeep = true;
            //
            // pnlReminder
            //
            pnlReminder.CanvasColor = System.Drawing.SystemColors.Control;
            pnlReminder.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            pnlReminder.Controls.Add(lblReminderUnit);
            pnlReminder.Controls.Add(diReminder);
            pnlReminder.Controls.Add(chkReminder);
            pnlReminder.Dock = DockStyle.Top;
            pnlReminder.Name = "pnlReminder";
            pnlReminder.Padding = new Padding(4);
            pnlReminder.Size = new System.Drawing.Size(560, 30);
            pnlReminder.TabIndex = 4;
            chkReminder.Dock = DockStyle.Left;
            chkReminder.Name = "chkReminder";
            chkReminder.Size = new System.Drawing.Size(90, 22);
            chkReminder.TabIndex = 0;
            chkReminder.Text = "%Erinnerung";
            chkReminder.CheckedChanged += new System.EventHandler(chkReminder_CheckedChanged);
            diReminder.Dock = DockStyle.Left;
            diReminder.Name = "diReminder";
            diReminder.Size = new System.Drawing.Size(70, 22);
            diReminder.TabIndex = 1;
            diReminder.DecimalPlaces = 0;
            diReminder.MinValue = 0;
            diReminder.MaxValue = 40320;
            lblReminderUnit.Dock = DockStyle.Left;
            lblReminderUnit.Name = "lblReminderUnit";
            lblReminderUnit.Size = new System.Drawing.Size(80, 22);
            lblReminderUnit.TabIndex = 2;
            lblReminderUnit.Text = "%Minuten";
            //
            // pnlParticipants
            //
            pnlParticipants.CanvasColor = System.Drawing.SystemColors.Control;
            pnlParticipants.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            pnlParticipants.Controls.Add(txtParticipants);
            pnlParticipants.Controls.Add(btnParticipants);
            pnlParticipants.Dock = DockStyle.Top;
            pnlParticipants.Name = "pnlParticipants";
            pnlParticipants.Padding = new Padding(4);
            pnlParticipants.Size = new System.Drawing.Size(560, 30);
            pnlParticipants.TabIndex = 5;
            btnParticipants.Dock = DockStyle.Left;
            btnParticipants.Name = "btnParticipants";
            btnParticipants.Size = new System.Drawing.Size(90, 22);
            btnParticipants.TabIndex = 0;
            btnParticipants.Text = "%Teilnehmer...";
            btnParticipants.Click += new System.EventHandler(btnParticipants_Click);
            txtParticipants.Dock = DockStyle.Fill;
            txtParticipants.Name = "txtParticipants";
            txtParticipants.TabIndex = 1;
            txtParticipants.Border.Class = "TextBoxBorder";
            txtParticipants.PreventEnterBeep = true;
            txtParticipants.ReadOnly = true;
            //
            // txtDescription
            //
            txtDescription.BackColor = System.Drawing.Color.White;
            txtDescription.Border.Class = "TextBoxBorder";
            txtDescription.Dock = DockStyle.Fill;
            txtDescription.ForeColor = System.Drawing.Color.Black;
            txtDescription.Multiline = true;
            txtDescription.Name = "txtDescription";
            txtDescription.ScrollBars = ScrollBars.Vertical;
            txtDescription.TabIndex = 7;
            //
            // frmCustomAppointment
            //
            AutoScaleDimensions = new System.Drawing.SizeF(96f, 96f);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnCancel;
            ClientSize = new System.Drawing.Size(560, 420);
            Controls.Add(txtDescription);
            Controls.Add(pnlParticipants);
            Controls.Add(pnlReminder);
            Controls.Add(pnlEnd);
            Controls.Add(pnlStart);
            Controls.Add(pnlLocation);
            Controls.Add(pnlSubject);
            Controls.Add(lblItem);
            Controls.Add(PanelEx1);
            DoubleBuffered = true;
            MaximizeBox = false;
            MinimizeBox = false;
            MinimumSize = new System.Drawing.Size(576, 400);
            Name = "frmCustomAppointment";
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = "frmCustomAppointment";
            FormClosing += new FormClosingEventHandler(frmCustomAppointment_FormClosing);
            Shown += new System.EventHandler(frmCustomAppointment_Shown);
            PanelEx1.ResumeLayout(false);
            pnlSubject.ResumeLayout(false);
            pnlLocation.ResumeLayout(false);
            pnlStart.ResumeLayout(false);
            pnlEnd.ResumeLayout(false);
            pnlReminder.ResumeLayout(false);
            pnlParticipants.ResumeLayout(false);
            ResumeLayout(false);
        }
    }
}
