using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace RenvaTix
{
    partial class frmDownloadCenter
    {
        private System.ComponentModel.IContainer components;
        internal PanelEx PanelEx1;
        internal ButtonX btnDownload;
        internal ButtonX btnClose;
        internal LabelX lblMaintenance;
        internal LabelX lblItem;
        internal DevComponents.DotNetBar.Controls.ListViewEx lvComponents;
        internal ColumnHeader chComponent;
        internal ColumnHeader chVersion;
        internal ColumnHeader chDate;
        internal ColumnHeader chState;
        internal DevComponents.DotNetBar.Controls.TextBoxX txtReleaseNote;
        internal System.Windows.Forms.Splitter Splitter1;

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
            btnDownload = new ButtonX();
            btnClose = new ButtonX();
            lblMaintenance = new LabelX();
            lblItem = new LabelX();
            lvComponents = new DevComponents.DotNetBar.Controls.ListViewEx();
            chComponent = new ColumnHeader();
            chVersion = new ColumnHeader();
            chDate = new ColumnHeader();
            chState = new ColumnHeader();
            txtReleaseNote = new DevComponents.DotNetBar.Controls.TextBoxX();
            Splitter1 = new System.Windows.Forms.Splitter();
            PanelEx1.SuspendLayout();
            SuspendLayout();
            //
            // PanelEx1
            //
            PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
            PanelEx1.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
            PanelEx1.Controls.Add(lblMaintenance);
            PanelEx1.Controls.Add(btnDownload);
            PanelEx1.Controls.Add(btnClose);
            PanelEx1.Dock = DockStyle.Bottom;
            PanelEx1.Name = "PanelEx1";
            PanelEx1.Size = new System.Drawing.Size(640, 33);
            PanelEx1.Style.Border = eBorderType.SingleLine;
            PanelEx1.TabIndex = 2;
            //
            // btnDownload
            //
            btnDownload.ColorTable = eButtonColor.OrangeWithBackground;
            btnDownload.Dock = DockStyle.Right;
            btnDownload.Enabled = false;
            btnDownload.Name = "btnDownload";
            btnDownload.Size = new System.Drawing.Size(100, 33);
            btnDownload.Style = eDotNetBarStyle.StyleManagerControlled;
            btnDownload.TabIndex = 0;
            btnDownload.Text = "%Herunterladen";
            btnDownload.Click += new System.EventHandler(btnDownload_Click);
            //
            // btnClose
            //
            btnClose.ColorTable = eButtonColor.OrangeWithBackground;
            btnClose.DialogResult = DialogResult.Cancel;
            btnClose.Dock = DockStyle.Right;
            btnClose.Name = "btnClose";
            btnClose.Size = new System.Drawing.Size(75, 33);
            btnClose.Style = eDotNetBarStyle.StyleManagerControlled;
            btnClose.TabIndex = 1;
            btnClose.Text = "%Schließen";
            //
            // lblMaintenance
            //
            lblMaintenance.Dock = DockStyle.Fill;
            lblMaintenance.Name = "lblMaintenance";
            lblMaintenance.Padding = new Padding(6, 0, 0, 0);
            lblMaintenance.TabIndex = 2;
            lblMaintenance.Text = "%Wartung:";
            //
            // lblItem
            //
            lblItem.Dock = DockStyle.Top;
            lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            lblItem.ImageTextSpacing = 5;
            lblItem.Name = "lblItem";
            lblItem.Size = new System.Drawing.Size(640, 36);
            lblItem.TabIndex = 3;
            lblItem.Text = "%Download-Center";
            //
            // lvComponents
            //
            lvComponents.Columns.AddRange(new ColumnHeader[] { chComponent, chVersion, chDate, chState });
            lvComponents.Dock = DockStyle.Fill;
            lvComponents.FullRowSelect = true;
            lvComponents.HideSelection = false;
            lvComponents.MultiSelect = false;
            lvComponents.Name = "lvComponents";
            lvComponents.TabIndex = 0;
            lvComponents.View = View.Details;
            lvComponents.SelectedIndexChanged += new System.EventHandler(lvComponents_SelectedIndexChanged);
            chComponent.Text = "%Komponente";
            chComponent.Width = 200;
            chVersion.Text = "%Version";
            chVersion.Width = 80;
            chDate.Text = "%Datum";
            chDate.Width = 80;
            chState.Text = "%Aktualisierungen";
            chState.Width = 250;
            //
            // Splitter1
            //
            Splitter1.Dock = DockStyle.Bottom;
            Splitter1.Name = "Splitter1";
            Splitter1.Size = new System.Drawing.Size(640, 4);
            //
            // txtReleaseNote
            //
            txtReleaseNote.BackColor = System.Drawing.Color.White;
            txtReleaseNote.Border.Class = "TextBoxBorder";
            txtReleaseNote.Dock = DockStyle.Bottom;
            txtReleaseNote.ForeColor = System.Drawing.Color.Black;
            txtReleaseNote.Multiline = true;
            txtReleaseNote.Name = "txtReleaseNote";
            txtReleaseNote.ReadOnly = true;
            txtReleaseNote.ScrollBars = ScrollBars.Vertical;
            txtReleaseNote.Size = new System.Drawing.Size(640, 120);
            txtReleaseNote.TabIndex = 1;
            //
            // frmDownloadCenter
            //
            AutoScaleDimensions = new System.Drawing.SizeF(96f, 96f);
            AutoScaleMode = AutoScaleMode.Dpi;
            CancelButton = btnClose;
            ClientSize = new System.Drawing.Size(640, 440);
            Controls.Add(lvComponents);
            Controls.Add(Splitter1);
            Controls.Add(txtReleaseNote);
            Controls.Add(lblItem);
            Controls.Add(PanelEx1);
            DoubleBuffered = true;
            MinimizeBox = false;
            MinimumSize = new System.Drawing.Size(500, 320);
            Name = "frmDownloadCenter";
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = "frmDownloadCenter";
            Shown += new System.EventHandler(frmDownloadCenter_Shown);
            PanelEx1.ResumeLayout(false);
            ResumeLayout(false);
        }
    }
}
