using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace RenvaTix.GUI.ModalForms
{
    partial class frmOfficeTemplatesCUDialog
    {
        private System.ComponentModel.IContainer components;
        internal PanelEx PanelEx1;
        internal ButtonX btnClose;
        internal LabelX lblItem;
        internal PanelEx PanelEx2;
        internal ButtonX btnInstallWord;
        internal ButtonX btnInstallExcel;
        internal ButtonX btnDownload;
        internal ButtonX btnDelete;
        internal DevComponents.DotNetBar.Controls.ListViewEx lvTemplates;
        internal ColumnHeader chName;
        internal ColumnHeader chType;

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
            btnClose = new ButtonX();
            lblItem = new LabelX();
            PanelEx2 = new PanelEx();
            btnInstallWord = new ButtonX();
            btnInstallExcel = new ButtonX();
            btnDownload = new ButtonX();
            btnDelete = new ButtonX();
            lvTemplates = new DevComponents.DotNetBar.Controls.ListViewEx();
            chName = new ColumnHeader();
            chType = new ColumnHeader();
            PanelEx1.SuspendLayout();
            PanelEx2.SuspendLayout();
            SuspendLayout();
            //
            // PanelEx1
            //
            PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
            PanelEx1.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            PanelEx1.Controls.Add(btnClose);
            PanelEx1.Dock = DockStyle.Bottom;
            PanelEx1.Name = "PanelEx1";
            PanelEx1.Size = new System.Drawing.Size(560, 33);
            PanelEx1.Style.Border = eBorderType.SingleLine;
            PanelEx1.TabIndex = 2;
            //
            // btnClose
            //
            btnClose.ColorTable = eButtonColor.OrangeWithBackground;
            btnClose.DialogResult = DialogResult.Cancel;
            btnClose.Dock = DockStyle.Right;
            btnClose.Name = "btnClose";
            btnClose.Size = new System.Drawing.Size(75, 33);
            btnClose.Style = eDotNetBarStyle.StyleManagerControlled;
            btnClose.TabIndex = 0;
            btnClose.Text = "%Schließen";
            //
            // lblItem
            //
            lblItem.Dock = DockStyle.Top;
            lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            lblItem.ImageTextSpacing = 5;
            lblItem.Name = "lblItem";
            lblItem.Size = new System.Drawing.Size(560, 36);
            lblItem.TabIndex = 3;
            lblItem.Text = "%Office-Vorlagen";
            //
            // PanelEx2
            //
            PanelEx2.CanvasColor = System.Drawing.SystemColors.Control;
            PanelEx2.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            PanelEx2.Controls.Add(btnDelete);
            PanelEx2.Controls.Add(btnDownload);
            PanelEx2.Controls.Add(btnInstallExcel);
            PanelEx2.Controls.Add(btnInstallWord);
            PanelEx2.Dock = DockStyle.Top;
            PanelEx2.Name = "PanelEx2";
            PanelEx2.Padding = new Padding(2);
            PanelEx2.Size = new System.Drawing.Size(560, 30);
            PanelEx2.TabIndex = 0;
            //
            // btnInstallWord
            //
            btnInstallWord.Dock = DockStyle.Left;
            btnInstallWord.Name = "btnInstallWord";
            btnInstallWord.Size = new System.Drawing.Size(160, 26);
            btnInstallWord.TabIndex = 0;
            btnInstallWord.Text = "%Word-Vorlage installieren...";
            btnInstallWord.Click += new System.EventHandler(btnInstallWord_Click);
            //
            // btnInstallExcel
            //
            btnInstallExcel.Dock = DockStyle.Left;
            btnInstallExcel.Name = "btnInstallExcel";
            btnInstallExcel.Size = new System.Drawing.Size(160, 26);
            btnInstallExcel.TabIndex = 1;
            btnInstallExcel.Text = "%Excel-Vorlage installieren...";
            btnInstallExcel.Click += new System.EventHandler(btnInstallExcel_Click);
            //
            // btnDownload
            //
            btnDownload.Dock = DockStyle.Left;
            btnDownload.Name = "btnDownload";
            btnDownload.Size = new System.Drawing.Size(110, 26);
            btnDownload.TabIndex = 2;
            btnDownload.Text = "%Herunterladen...";
            btnDownload.Click += new System.EventHandler(btnDownload_Click);
            //
            // btnDelete
            //
            btnDelete.Dock = DockStyle.Left;
            btnDelete.Name = "btnDelete";
            btnDelete.Size = new System.Drawing.Size(80, 26);
            btnDelete.TabIndex = 3;
            btnDelete.Text = "%Löschen";
            btnDelete.Click += new System.EventHandler(btnDelete_Click);
            //
            // lvTemplates
            //
            lvTemplates.Columns.AddRange(new ColumnHeader[] { chName, chType });
            lvTemplates.Dock = DockStyle.Fill;
            lvTemplates.FullRowSelect = true;
            lvTemplates.HideSelection = false;
            lvTemplates.Name = "lvTemplates";
            lvTemplates.TabIndex = 1;
            lvTemplates.View = View.Details;
            lvTemplates.SelectedIndexChanged += new System.EventHandler(lvTemplates_SelectedIndexChanged);
            chName.Text = "%Name";
            chName.Width = 360;
            chType.Text = "%Typ";
            chType.Width = 160;
            //
            // frmOfficeTemplatesCUDialog
            //
            AutoScaleDimensions = new System.Drawing.SizeF(96f, 96f);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnClose;
            ClientSize = new System.Drawing.Size(560, 360);
            Controls.Add(lvTemplates);
            Controls.Add(PanelEx2);
            Controls.Add(lblItem);
            Controls.Add(PanelEx1);
            DoubleBuffered = true;
            MaximizeBox = false;
            MinimizeBox = false;
            MinimumSize = new System.Drawing.Size(560, 260);
            Name = "frmOfficeTemplatesCUDialog";
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = "frmOfficeTemplatesCUDialog";
            PanelEx1.ResumeLayout(false);
            PanelEx2.ResumeLayout(false);
            ResumeLayout(false);
        }
    }
}
