namespace RenvaTix.GUI.ModalForms
{
    partial class frmArchiveCUDialog
    {
        private System.ComponentModel.IContainer components = null;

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

        private void InitializeComponent()
        {
            this.PanelEx1 = new DevComponents.DotNetBar.PanelEx();
            this.btnDownloadfolder = new DevComponents.DotNetBar.ButtonX();
            this.btnOK = new DevComponents.DotNetBar.ButtonX();
            this.btnCancel = new DevComponents.DotNetBar.ButtonX();
            this.PanelEx2 = new DevComponents.DotNetBar.PanelEx();
            this.txtName = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.lblName = new DevComponents.DotNetBar.LabelX();
            this.PanelEx3 = new DevComponents.DotNetBar.PanelEx();
            this.txtDescription = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.lblDescription = new DevComponents.DotNetBar.LabelX();
            this.lblItem = new DevComponents.DotNetBar.LabelX();
            this.gpFiles = new DevComponents.DotNetBar.Controls.GroupPanel();
            this.lvArchiveFiles = new DevComponents.DotNetBar.Controls.ListViewEx();
            this.ColumnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.ColumnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.BarDotx = new DevComponents.DotNetBar.Bar();
            this.biAddFile = new DevComponents.DotNetBar.ButtonItem();
            this.biDownloadFiles = new DevComponents.DotNetBar.ButtonItem();
            this.biDeleteFiles = new DevComponents.DotNetBar.ButtonItem();
            this.PanelEx5 = new DevComponents.DotNetBar.PanelEx();
            this.PanelEx1.SuspendLayout();
            this.PanelEx2.SuspendLayout();
            this.PanelEx3.SuspendLayout();
            this.gpFiles.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.BarDotx)).BeginInit();
            this.PanelEx5.SuspendLayout();
            this.SuspendLayout();
            // 
            // PanelEx1
            // 
            this.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx1.Controls.Add(this.btnDownloadfolder);
            this.PanelEx1.Controls.Add(this.btnOK);
            this.PanelEx1.Controls.Add(this.btnCancel);
            this.PanelEx1.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.PanelEx1.Location = new System.Drawing.Point(0, 395);
            this.PanelEx1.Margin = new System.Windows.Forms.Padding(2);
            this.PanelEx1.Name = "PanelEx1";
            this.PanelEx1.Size = new System.Drawing.Size(507, 33);
            this.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
            this.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx1.Style.GradientAngle = 90;
            this.PanelEx1.TabIndex = 8;
            // 
            // btnDownloadfolder
            // 
            this.btnDownloadfolder.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnDownloadfolder.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnDownloadfolder.Dock = System.Windows.Forms.DockStyle.Left;
            this.btnDownloadfolder.Location = new System.Drawing.Point(0, 0);
            this.btnDownloadfolder.Margin = new System.Windows.Forms.Padding(2);
            this.btnDownloadfolder.Name = "btnDownloadfolder";
            this.btnDownloadfolder.Size = new System.Drawing.Size(110, 33);
            this.btnDownloadfolder.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnDownloadfolder.TabIndex = 8;
            this.btnDownloadfolder.Text = "%Downloadordner...";
            this.btnDownloadfolder.Click += new System.EventHandler(this.btnDownloadfolder_Click);
            // 
            // btnOK
            // 
            this.btnOK.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnOK.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnOK.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnOK.Location = new System.Drawing.Point(357, 0);
            this.btnOK.Margin = new System.Windows.Forms.Padding(2);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 33);
            this.btnOK.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnOK.TabIndex = 6;
            this.btnOK.Text = "%Speichern";
            // 
            // btnCancel
            // 
            this.btnCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnCancel.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnCancel.Location = new System.Drawing.Point(432, 0);
            this.btnCancel.Margin = new System.Windows.Forms.Padding(2);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 33);
            this.btnCancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnCancel.TabIndex = 7;
            this.btnCancel.Text = "%Abbrechen";
            // 
            // PanelEx2
            // 
            this.PanelEx2.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx2.Controls.Add(this.txtName);
            this.PanelEx2.Controls.Add(this.lblName);
            this.PanelEx2.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx2.Dock = System.Windows.Forms.DockStyle.Top;
            this.PanelEx2.Location = new System.Drawing.Point(0, 36);
            this.PanelEx2.Margin = new System.Windows.Forms.Padding(2);
            this.PanelEx2.Name = "PanelEx2";
            this.PanelEx2.Padding = new System.Windows.Forms.Padding(5);
            this.PanelEx2.Size = new System.Drawing.Size(507, 32);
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
            this.txtName.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txtName.ForeColor = System.Drawing.Color.Black;
            this.txtName.Location = new System.Drawing.Point(96, 5);
            this.txtName.Margin = new System.Windows.Forms.Padding(2);
            this.txtName.Name = "txtName";
            this.txtName.PreventEnterBeep = true;
            this.txtName.Size = new System.Drawing.Size(406, 20);
            this.txtName.TabIndex = 0;
            this.txtName.TextChanged += new System.EventHandler(this.txtName_TextChanged);
            // 
            // lblName
            // 
            this.lblName.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblName.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblName.Location = new System.Drawing.Point(5, 5);
            this.lblName.Margin = new System.Windows.Forms.Padding(2);
            this.lblName.Name = "lblName";
            this.lblName.Size = new System.Drawing.Size(91, 22);
            this.lblName.TabIndex = 0;
            this.lblName.Text = "%Name:";
            this.lblName.TextLineAlignment = System.Drawing.StringAlignment.Near;
            // 
            // PanelEx3
            // 
            this.PanelEx3.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx3.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx3.Controls.Add(this.txtDescription);
            this.PanelEx3.Controls.Add(this.lblDescription);
            this.PanelEx3.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx3.Dock = System.Windows.Forms.DockStyle.Top;
            this.PanelEx3.Location = new System.Drawing.Point(0, 68);
            this.PanelEx3.Margin = new System.Windows.Forms.Padding(2);
            this.PanelEx3.Name = "PanelEx3";
            this.PanelEx3.Padding = new System.Windows.Forms.Padding(5);
            this.PanelEx3.Size = new System.Drawing.Size(507, 75);
            this.PanelEx3.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx3.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx3.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx3.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx3.Style.GradientAngle = 90;
            this.PanelEx3.TabIndex = 19;
            // 
            // txtDescription
            // 
            this.txtDescription.BackColor = System.Drawing.Color.White;
            this.txtDescription.Border.Class = "TextBoxBorder";
            this.txtDescription.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.txtDescription.DisabledBackColor = System.Drawing.Color.White;
            this.txtDescription.Dock = System.Windows.Forms.DockStyle.Left;
            this.txtDescription.ForeColor = System.Drawing.Color.Black;
            this.txtDescription.Location = new System.Drawing.Point(96, 5);
            this.txtDescription.Margin = new System.Windows.Forms.Padding(2);
            this.txtDescription.Multiline = true;
            this.txtDescription.Name = "txtDescription";
            this.txtDescription.PreventEnterBeep = true;
            this.txtDescription.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtDescription.Size = new System.Drawing.Size(406, 65);
            this.txtDescription.TabIndex = 5;
            this.txtDescription.TextChanged += new System.EventHandler(this.txtDescription_TextChanged);
            // 
            // lblDescription
            // 
            this.lblDescription.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblDescription.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblDescription.Location = new System.Drawing.Point(5, 5);
            this.lblDescription.Margin = new System.Windows.Forms.Padding(2);
            this.lblDescription.Name = "lblDescription";
            this.lblDescription.Size = new System.Drawing.Size(91, 65);
            this.lblDescription.TabIndex = 0;
            this.lblDescription.Text = "%Beschreibung:";
            this.lblDescription.TextLineAlignment = System.Drawing.StringAlignment.Near;
            // 
            // lblItem
            // 
            this.lblItem.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblItem.Dock = System.Windows.Forms.DockStyle.Top;
            this.lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblItem.Image = RenvaTix.Properties.Resources.Application24;
            this.lblItem.ImageTextSpacing = 5;
            this.lblItem.Location = new System.Drawing.Point(0, 0);
            this.lblItem.Margin = new System.Windows.Forms.Padding(2);
            this.lblItem.Name = "lblItem";
            this.lblItem.Size = new System.Drawing.Size(507, 36);
            this.lblItem.TabIndex = 49;
            this.lblItem.Text = "%Archiv bearbeiten";
            // 
            // gpFiles
            // 
            this.gpFiles.BackColor = System.Drawing.Color.FromArgb(255, 255, 255);
            this.gpFiles.CanvasColor = System.Drawing.SystemColors.Control;
            this.gpFiles.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.gpFiles.Controls.Add(this.lvArchiveFiles);
            this.gpFiles.Controls.Add(this.BarDotx);
            this.gpFiles.DisabledBackColor = System.Drawing.Color.Empty;
            this.gpFiles.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gpFiles.Location = new System.Drawing.Point(4, 4);
            this.gpFiles.Name = "gpFiles";
            this.gpFiles.Size = new System.Drawing.Size(499, 244);
            this.gpFiles.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
            this.gpFiles.Style.BackColorGradientAngle = 90;
            this.gpFiles.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.gpFiles.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid;
            this.gpFiles.Style.BorderBottomWidth = 1;
            this.gpFiles.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.gpFiles.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid;
            this.gpFiles.Style.BorderLeftWidth = 1;
            this.gpFiles.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid;
            this.gpFiles.Style.BorderRightWidth = 1;
            this.gpFiles.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid;
            this.gpFiles.Style.BorderTopWidth = 1;
            this.gpFiles.Style.CornerDiameter = 4;
            this.gpFiles.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded;
            this.gpFiles.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center;
            this.gpFiles.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.gpFiles.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near;
            this.gpFiles.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.gpFiles.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.gpFiles.TabIndex = 64;
            this.gpFiles.Text = "%enthaltene Dateien";
            // 
            // lvArchiveFiles
            // 
            this.lvArchiveFiles.BackColor = System.Drawing.Color.White;
            this.lvArchiveFiles.Border.Class = "ListViewBorder";
            this.lvArchiveFiles.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lvArchiveFiles.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.ColumnHeader1,
            this.ColumnHeader2});
            this.lvArchiveFiles.DisabledBackColor = System.Drawing.Color.Empty;
            this.lvArchiveFiles.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lvArchiveFiles.ForeColor = System.Drawing.Color.Black;
            this.lvArchiveFiles.FullRowSelect = true;
            this.lvArchiveFiles.GridLines = true;
            this.lvArchiveFiles.HideSelection = false;
            this.lvArchiveFiles.Location = new System.Drawing.Point(0, 27);
            this.lvArchiveFiles.Margin = new System.Windows.Forms.Padding(5);
            this.lvArchiveFiles.Name = "lvArchiveFiles";
            this.lvArchiveFiles.Size = new System.Drawing.Size(493, 196);
            this.lvArchiveFiles.TabIndex = 26;
            this.lvArchiveFiles.UseCompatibleStateImageBehavior = false;
            this.lvArchiveFiles.View = System.Windows.Forms.View.Details;
            this.lvArchiveFiles.SelectedIndexChanged += new System.EventHandler(this.lvArchiveFiles_SelectedIndexChanged);
            // 
            // ColumnHeader1
            // 
            this.ColumnHeader1.Text = "Name";
            this.ColumnHeader1.Width = 371;
            // 
            // ColumnHeader2
            // 
            this.ColumnHeader2.Text = "Herkunft";
            this.ColumnHeader2.Width = 120;
            // 
            // BarDotx
            // 
            this.BarDotx.AntiAlias = true;
            this.BarDotx.BackColor = System.Drawing.SystemColors.Control;
            this.BarDotx.Dock = System.Windows.Forms.DockStyle.Top;
            this.BarDotx.DockSide = DevComponents.DotNetBar.eDockSide.Document;
            this.BarDotx.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.BarDotx.IsMaximized = false;
            this.BarDotx.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.biAddFile,
            this.biDownloadFiles,
            this.biDeleteFiles});
            this.BarDotx.Location = new System.Drawing.Point(0, 0);
            this.BarDotx.Name = "BarDotx";
            this.BarDotx.RoundCorners = false;
            this.BarDotx.SingleLineColor = System.Drawing.Color.Maroon;
            this.BarDotx.Size = new System.Drawing.Size(493, 27);
            this.BarDotx.Stretch = true;
            this.BarDotx.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.BarDotx.TabIndex = 25;
            this.BarDotx.TabStop = false;
            // 
            // biAddFile
            // 
            this.biAddFile.Image = RenvaTix.Properties.Resources.Application16;
            this.biAddFile.Name = "biAddFile";
            this.biAddFile.Text = "%Add";
            this.biAddFile.Click += new System.EventHandler(this.biAddFile_Click);
            // 
            // biDownloadFiles
            // 
            this.biDownloadFiles.Enabled = false;
            this.biDownloadFiles.Image = RenvaTix.Properties.Resources.Application16;
            this.biDownloadFiles.Name = "biDownloadFiles";
            this.biDownloadFiles.Text = "%Download";
            this.biDownloadFiles.Click += new System.EventHandler(this.biDownloadFiles_Click);
            // 
            // biDeleteFiles
            // 
            this.biDeleteFiles.BeginGroup = true;
            this.biDeleteFiles.Enabled = false;
            this.biDeleteFiles.Image = RenvaTix.Properties.Resources.Application16;
            this.biDeleteFiles.Name = "biDeleteFiles";
            this.biDeleteFiles.Text = "%Delete";
            this.biDeleteFiles.Click += new System.EventHandler(this.biDeleteFiles_Click);
            // 
            // PanelEx5
            // 
            this.PanelEx5.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx5.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx5.Controls.Add(this.gpFiles);
            this.PanelEx5.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx5.Dock = System.Windows.Forms.DockStyle.Fill;
            this.PanelEx5.Location = new System.Drawing.Point(0, 143);
            this.PanelEx5.Name = "PanelEx5";
            this.PanelEx5.Padding = new System.Windows.Forms.Padding(4);
            this.PanelEx5.Size = new System.Drawing.Size(507, 252);
            this.PanelEx5.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx5.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx5.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
            this.PanelEx5.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx5.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx5.Style.GradientAngle = 90;
            this.PanelEx5.TabIndex = 65;
            this.PanelEx5.Text = "PanelEx5";
            // 
            // frmArchiveCUDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(507, 428);
            this.Controls.Add(this.PanelEx5);
            this.Controls.Add(this.PanelEx3);
            this.Controls.Add(this.PanelEx2);
            this.Controls.Add(this.PanelEx1);
            this.Controls.Add(this.lblItem);
            this.DoubleBuffered = true;
            this.Margin = new System.Windows.Forms.Padding(2);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(523, 467);
            this.Name = "frmArchiveCUDialog";
            this.Text = "frmArchiveCUDialog";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmSubjectCUDialog_FormClosing);
            this.Shown += new System.EventHandler(this.frmArchiveCUDialog_Shown);
            this.PanelEx1.ResumeLayout(false);
            this.PanelEx2.ResumeLayout(false);
            this.PanelEx3.ResumeLayout(false);
            this.gpFiles.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.BarDotx)).EndInit();
            this.PanelEx5.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        internal DevComponents.DotNetBar.PanelEx PanelEx1;
        internal DevComponents.DotNetBar.ButtonX btnOK;
        internal DevComponents.DotNetBar.ButtonX btnCancel;
        internal DevComponents.DotNetBar.PanelEx PanelEx2;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtName;
        internal DevComponents.DotNetBar.LabelX lblName;
        internal DevComponents.DotNetBar.PanelEx PanelEx3;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtDescription;
        internal DevComponents.DotNetBar.LabelX lblDescription;
        internal DevComponents.DotNetBar.LabelX lblItem;
        internal DevComponents.DotNetBar.Controls.GroupPanel gpFiles;
        internal DevComponents.DotNetBar.Bar BarDotx;
        internal DevComponents.DotNetBar.ButtonItem biAddFile;
        internal DevComponents.DotNetBar.ButtonItem biDownloadFiles;
        internal DevComponents.DotNetBar.ButtonItem biDeleteFiles;
        internal DevComponents.DotNetBar.PanelEx PanelEx5;
        internal DevComponents.DotNetBar.Controls.ListViewEx lvArchiveFiles;
        internal System.Windows.Forms.ColumnHeader ColumnHeader1;
        internal System.Windows.Forms.ColumnHeader ColumnHeader2;
        internal DevComponents.DotNetBar.ButtonX btnDownloadfolder;
    }
}
