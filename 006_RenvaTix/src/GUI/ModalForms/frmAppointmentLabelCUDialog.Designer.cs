namespace RenvaTix.GUI.ModalForms
{
    partial class frmAppointmentLabelCUDialog
    {
        private System.ComponentModel.IContainer components = null;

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

        #region "Windows Form Designer generated code"

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.PanelEx1 = new DevComponents.DotNetBar.PanelEx();
            this.btnOK = new DevComponents.DotNetBar.ButtonX();
            this.btnCancel = new DevComponents.DotNetBar.ButtonX();
            this.PanelEx2 = new DevComponents.DotNetBar.PanelEx();
            this.txtName = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.lblLabel = new DevComponents.DotNetBar.LabelX();
            this.lblItem = new DevComponents.DotNetBar.LabelX();
            this.PanelEx3 = new DevComponents.DotNetBar.PanelEx();
            this.btnColor = new DevComponents.DotNetBar.ButtonX();
            this.txtUserColor = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.lblFarbe = new DevComponents.DotNetBar.LabelX();
            this.PanelEx4 = new DevComponents.DotNetBar.PanelEx();
            this.btnSystemColor = new DevComponents.DotNetBar.ButtonX();
            this.chkInListbox = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.lblShowInListbox = new DevComponents.DotNetBar.LabelX();
            this.PanelEx5 = new DevComponents.DotNetBar.PanelEx();
            this.chkDefault = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.lblDefault = new DevComponents.DotNetBar.LabelX();
            this.PanelEx1.SuspendLayout();
            this.PanelEx2.SuspendLayout();
            this.PanelEx3.SuspendLayout();
            this.PanelEx4.SuspendLayout();
            this.PanelEx5.SuspendLayout();
            this.SuspendLayout();
            // 
            // PanelEx1
            // 
            this.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx1.Controls.Add(this.btnOK);
            this.PanelEx1.Controls.Add(this.btnCancel);
            this.PanelEx1.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.PanelEx1.Location = new System.Drawing.Point(0, 153);
            this.PanelEx1.Margin = new System.Windows.Forms.Padding(2);
            this.PanelEx1.Name = "PanelEx1";
            this.PanelEx1.Size = new System.Drawing.Size(371, 33);
            this.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
            this.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx1.Style.GradientAngle = 90;
            this.PanelEx1.TabIndex = 0;
            // 
            // btnOK
            // 
            this.btnOK.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnOK.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnOK.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnOK.Enabled = false;
            this.btnOK.Location = new System.Drawing.Point(221, 0);
            this.btnOK.Margin = new System.Windows.Forms.Padding(2);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 33);
            this.btnOK.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnOK.TabIndex = 0;
            this.btnOK.Text = "%Speíchern";
            // 
            // btnCancel
            // 
            this.btnCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnCancel.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnCancel.Location = new System.Drawing.Point(296, 0);
            this.btnCancel.Margin = new System.Windows.Forms.Padding(2);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 33);
            this.btnCancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnCancel.TabIndex = 1;
            this.btnCancel.Text = "%Abbrechen";
            // 
            // PanelEx2
            // 
            this.PanelEx2.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx2.Controls.Add(this.txtName);
            this.PanelEx2.Controls.Add(this.lblLabel);
            this.PanelEx2.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx2.Dock = System.Windows.Forms.DockStyle.Top;
            this.PanelEx2.Location = new System.Drawing.Point(0, 36);
            this.PanelEx2.Margin = new System.Windows.Forms.Padding(2);
            this.PanelEx2.Name = "PanelEx2";
            this.PanelEx2.Padding = new System.Windows.Forms.Padding(4);
            this.PanelEx2.Size = new System.Drawing.Size(371, 29);
            this.PanelEx2.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx2.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx2.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx2.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx2.Style.GradientAngle = 90;
            this.PanelEx2.TabIndex = 12;
            // 
            // txtName
            // 
            this.txtName.BackColor = System.Drawing.Color.White;
            this.txtName.Border.Class = "TextBoxBorder";
            this.txtName.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.txtName.DisabledBackColor = System.Drawing.Color.White;
            this.txtName.Dock = System.Windows.Forms.DockStyle.Left;
            this.txtName.ForeColor = System.Drawing.Color.Black;
            this.txtName.Location = new System.Drawing.Point(122, 4);
            this.txtName.MaxLength = 150;
            this.txtName.Name = "txtName";
            this.txtName.PreventEnterBeep = true;
            this.txtName.Size = new System.Drawing.Size(241, 20);
            this.txtName.TabIndex = 2;
            this.txtName.TextChanged += new System.EventHandler(this.txtName_TextChanged);
            // 
            // lblLabel
            // 
            this.lblLabel.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblLabel.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblLabel.Location = new System.Drawing.Point(4, 4);
            this.lblLabel.Margin = new System.Windows.Forms.Padding(2);
            this.lblLabel.Name = "lblLabel";
            this.lblLabel.Size = new System.Drawing.Size(118, 21);
            this.lblLabel.TabIndex = 0;
            this.lblLabel.Text = "%Bezeichnung:";
            // 
            // lblItem
            // 
            this.lblItem.BackColor = System.Drawing.SystemColors.Control;
            this.lblItem.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblItem.Dock = System.Windows.Forms.DockStyle.Top;
            this.lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblItem.Image = global::RenvaTix.Properties.Resources.Application24;
            this.lblItem.ImageTextSpacing = 5;
            this.lblItem.Location = new System.Drawing.Point(0, 0);
            this.lblItem.Margin = new System.Windows.Forms.Padding(2);
            this.lblItem.Name = "lblItem";
            this.lblItem.Size = new System.Drawing.Size(371, 36);
            this.lblItem.TabIndex = 49;
            this.lblItem.Text = "%Terminbezeichnung bearbeiten";
            // 
            // PanelEx3
            // 
            this.PanelEx3.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx3.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx3.Controls.Add(this.btnColor);
            this.PanelEx3.Controls.Add(this.txtUserColor);
            this.PanelEx3.Controls.Add(this.lblFarbe);
            this.PanelEx3.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx3.Dock = System.Windows.Forms.DockStyle.Top;
            this.PanelEx3.Location = new System.Drawing.Point(0, 65);
            this.PanelEx3.Margin = new System.Windows.Forms.Padding(2);
            this.PanelEx3.Name = "PanelEx3";
            this.PanelEx3.Padding = new System.Windows.Forms.Padding(4);
            this.PanelEx3.Size = new System.Drawing.Size(371, 29);
            this.PanelEx3.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx3.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx3.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx3.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx3.Style.GradientAngle = 90;
            this.PanelEx3.TabIndex = 76;
            // 
            // btnColor
            // 
            this.btnColor.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnColor.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnColor.Dock = System.Windows.Forms.DockStyle.Left;
            this.btnColor.Image = global::RenvaTix.Properties.Resources.Application16;
            this.btnColor.Location = new System.Drawing.Point(338, 4);
            this.btnColor.Name = "btnColor";
            this.btnColor.Size = new System.Drawing.Size(23, 21);
            this.btnColor.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnColor.TabIndex = 2;
            this.btnColor.Click += new System.EventHandler(this.btnColor_Click);
            // 
            // txtUserColor
            // 
            this.txtUserColor.BackColor = System.Drawing.Color.White;
            this.txtUserColor.Border.Class = "TextBoxBorder";
            this.txtUserColor.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.txtUserColor.DisabledBackColor = System.Drawing.Color.White;
            this.txtUserColor.Dock = System.Windows.Forms.DockStyle.Left;
            this.txtUserColor.Enabled = false;
            this.txtUserColor.ForeColor = System.Drawing.Color.Black;
            this.txtUserColor.Location = new System.Drawing.Point(122, 4);
            this.txtUserColor.Name = "txtUserColor";
            this.txtUserColor.PreventEnterBeep = true;
            this.txtUserColor.Size = new System.Drawing.Size(216, 20);
            this.txtUserColor.TabIndex = 1;
            // 
            // lblFarbe
            // 
            this.lblFarbe.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblFarbe.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblFarbe.Location = new System.Drawing.Point(4, 4);
            this.lblFarbe.Margin = new System.Windows.Forms.Padding(2);
            this.lblFarbe.Name = "lblFarbe";
            this.lblFarbe.Size = new System.Drawing.Size(118, 21);
            this.lblFarbe.TabIndex = 0;
            this.lblFarbe.Text = "%Farbe:";
            // 
            // PanelEx4
            // 
            this.PanelEx4.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx4.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx4.Controls.Add(this.btnSystemColor);
            this.PanelEx4.Controls.Add(this.chkInListbox);
            this.PanelEx4.Controls.Add(this.lblShowInListbox);
            this.PanelEx4.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx4.Dock = System.Windows.Forms.DockStyle.Top;
            this.PanelEx4.Location = new System.Drawing.Point(0, 94);
            this.PanelEx4.Margin = new System.Windows.Forms.Padding(2);
            this.PanelEx4.Name = "PanelEx4";
            this.PanelEx4.Padding = new System.Windows.Forms.Padding(4);
            this.PanelEx4.Size = new System.Drawing.Size(371, 29);
            this.PanelEx4.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx4.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx4.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx4.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx4.Style.GradientAngle = 90;
            this.PanelEx4.TabIndex = 89;
            // 
            // btnSystemColor
            // 
            this.btnSystemColor.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnSystemColor.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnSystemColor.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnSystemColor.Location = new System.Drawing.Point(221, 4);
            this.btnSystemColor.Margin = new System.Windows.Forms.Padding(2);
            this.btnSystemColor.Name = "btnSystemColor";
            this.btnSystemColor.Size = new System.Drawing.Size(146, 21);
            this.btnSystemColor.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnSystemColor.TabIndex = 2;
            this.btnSystemColor.Text = "%Systemfarbe";
            this.btnSystemColor.Click += new System.EventHandler(this.btnSystemColor_Click);
            // 
            // chkInListbox
            // 
            this.chkInListbox.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkInListbox.Dock = System.Windows.Forms.DockStyle.Left;
            this.chkInListbox.Location = new System.Drawing.Point(122, 4);
            this.chkInListbox.Name = "chkInListbox";
            this.chkInListbox.Size = new System.Drawing.Size(20, 21);
            this.chkInListbox.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkInListbox.TabIndex = 1;
            this.chkInListbox.CheckedChanged += new System.EventHandler(this.chkInListbox_CheckedChanged);
            // 
            // lblShowInListbox
            // 
            this.lblShowInListbox.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblShowInListbox.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblShowInListbox.Location = new System.Drawing.Point(4, 4);
            this.lblShowInListbox.Margin = new System.Windows.Forms.Padding(2);
            this.lblShowInListbox.Name = "lblShowInListbox";
            this.lblShowInListbox.Size = new System.Drawing.Size(118, 21);
            this.lblShowInListbox.TabIndex = 0;
            this.lblShowInListbox.Text = "%In Listbox:";
            // 
            // PanelEx5
            // 
            this.PanelEx5.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx5.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx5.Controls.Add(this.chkDefault);
            this.PanelEx5.Controls.Add(this.lblDefault);
            this.PanelEx5.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx5.Dock = System.Windows.Forms.DockStyle.Top;
            this.PanelEx5.Location = new System.Drawing.Point(0, 123);
            this.PanelEx5.Margin = new System.Windows.Forms.Padding(2);
            this.PanelEx5.Name = "PanelEx5";
            this.PanelEx5.Padding = new System.Windows.Forms.Padding(4);
            this.PanelEx5.Size = new System.Drawing.Size(371, 29);
            this.PanelEx5.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx5.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx5.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx5.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx5.Style.GradientAngle = 90;
            this.PanelEx5.TabIndex = 93;
            // 
            // chkDefault
            // 
            this.chkDefault.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkDefault.Dock = System.Windows.Forms.DockStyle.Left;
            this.chkDefault.Location = new System.Drawing.Point(122, 4);
            this.chkDefault.Name = "chkDefault";
            this.chkDefault.Size = new System.Drawing.Size(20, 21);
            this.chkDefault.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkDefault.TabIndex = 1;
            this.chkDefault.CheckedChanged += new System.EventHandler(this.chkDefault_CheckedChanged);
            // 
            // lblDefault
            // 
            this.lblDefault.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblDefault.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblDefault.Location = new System.Drawing.Point(4, 4);
            this.lblDefault.Margin = new System.Windows.Forms.Padding(2);
            this.lblDefault.Name = "lblDefault";
            this.lblDefault.Size = new System.Drawing.Size(118, 21);
            this.lblDefault.TabIndex = 0;
            this.lblDefault.Text = "%Voreingestellt:";
            // 
            // frmAppointmentLabelCUDialog
            // 
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.BackColor = System.Drawing.SystemColors.Window;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(371, 186);
            this.Controls.Add(this.PanelEx5);
            this.Controls.Add(this.PanelEx4);
            this.Controls.Add(this.PanelEx3);
            this.Controls.Add(this.PanelEx1);
            this.Controls.Add(this.PanelEx2);
            this.Controls.Add(this.lblItem);
            this.DoubleBuffered = true;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Margin = new System.Windows.Forms.Padding(2);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmAppointmentLabelCUDialog";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "frmAppointmentColorCUDialog";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmAppointmentLabelCUDialog_FormClosing);
            this.Shown += new System.EventHandler(this.frmAppointmentLabelCUDialog_Shown);
            this.PanelEx1.ResumeLayout(false);
            this.PanelEx2.ResumeLayout(false);
            this.PanelEx3.ResumeLayout(false);
            this.PanelEx4.ResumeLayout(false);
            this.PanelEx5.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion

        internal DevComponents.DotNetBar.PanelEx PanelEx1;
        internal DevComponents.DotNetBar.ButtonX btnOK;
        internal DevComponents.DotNetBar.ButtonX btnCancel;
        internal DevComponents.DotNetBar.PanelEx PanelEx2;
        internal DevComponents.DotNetBar.LabelX lblLabel;
        internal DevComponents.DotNetBar.LabelX lblItem;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtUserColor;
        internal DevComponents.DotNetBar.PanelEx PanelEx3;
        internal DevComponents.DotNetBar.ButtonX btnColor;
        internal DevComponents.DotNetBar.LabelX lblFarbe;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtName;
        internal DevComponents.DotNetBar.PanelEx PanelEx4;
        internal DevComponents.DotNetBar.LabelX lblShowInListbox;
        internal DevComponents.DotNetBar.Controls.CheckBoxX chkInListbox;
        internal DevComponents.DotNetBar.PanelEx PanelEx5;
        internal DevComponents.DotNetBar.Controls.CheckBoxX chkDefault;
        internal DevComponents.DotNetBar.LabelX lblDefault;
        internal DevComponents.DotNetBar.ButtonX btnSystemColor;
    }
}
