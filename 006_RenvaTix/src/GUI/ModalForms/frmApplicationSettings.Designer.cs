namespace RenvaTix.GUI.ModalForms
{
	partial class frmApplicationSettings
	{
		private System.ComponentModel.IContainer components;
		internal DevComponents.DotNetBar.PanelEx PanelEx1;
		internal DevComponents.DotNetBar.ButtonX btnClose;
		internal DevComponents.DotNetBar.SuperTabControl SuperTabControl1;
		internal DevComponents.DotNetBar.SuperTabControlPanel SuperTabControlPanel2;
		internal DevComponents.DotNetBar.AdvPropertyGrid pgUserSettings;
		internal DevComponents.DotNetBar.SuperTabItem stiSettings;
		internal DevComponents.DotNetBar.SuperTabControlPanel SuperTabControlPanel3;
		internal DevComponents.DotNetBar.SuperTabItem stiServerLicense;
		internal DevComponents.DotNetBar.AdvPropertyGrid pgServerLicenseSettings;
		internal DevComponents.DotNetBar.SuperTabControlPanel SuperTabControlPanel4;
		internal DevComponents.DotNetBar.AdvPropertyGrid pgSystemSettings;
		internal DevComponents.DotNetBar.SuperTabItem stiSystem;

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
			this.PanelEx1 = new DevComponents.DotNetBar.PanelEx();
			this.btnClose = new DevComponents.DotNetBar.ButtonX();
			this.SuperTabControl1 = new DevComponents.DotNetBar.SuperTabControl();
			this.SuperTabControlPanel4 = new DevComponents.DotNetBar.SuperTabControlPanel();
			this.pgSystemSettings = new DevComponents.DotNetBar.AdvPropertyGrid();
			this.stiSystem = new DevComponents.DotNetBar.SuperTabItem();
			this.SuperTabControlPanel2 = new DevComponents.DotNetBar.SuperTabControlPanel();
			this.pgUserSettings = new DevComponents.DotNetBar.AdvPropertyGrid();
			this.stiSettings = new DevComponents.DotNetBar.SuperTabItem();
			this.SuperTabControlPanel3 = new DevComponents.DotNetBar.SuperTabControlPanel();
			this.pgServerLicenseSettings = new DevComponents.DotNetBar.AdvPropertyGrid();
			this.stiServerLicense = new DevComponents.DotNetBar.SuperTabItem();
			this.PanelEx1.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.SuperTabControl1)).BeginInit();
			this.SuperTabControl1.SuspendLayout();
			this.SuperTabControlPanel4.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.pgSystemSettings)).BeginInit();
			this.SuperTabControlPanel2.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.pgUserSettings)).BeginInit();
			this.SuperTabControlPanel3.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.pgServerLicenseSettings)).BeginInit();
			this.SuspendLayout();
			//
			// PanelEx1
			//
			this.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
			this.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx1.Controls.Add(this.btnClose);
			this.PanelEx1.DisabledBackColor = System.Drawing.Color.Empty;
			this.PanelEx1.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.PanelEx1.Location = new System.Drawing.Point(0, 400);
			this.PanelEx1.Margin = new System.Windows.Forms.Padding(2);
			this.PanelEx1.Name = "PanelEx1";
			this.PanelEx1.Size = new System.Drawing.Size(765, 33);
			this.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center;
			this.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
			this.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx1.Style.GradientAngle = 90;
			this.PanelEx1.TabIndex = 0;
			//
			// btnClose
			//
			this.btnClose.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btnClose.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnClose.Dock = System.Windows.Forms.DockStyle.Right;
			this.btnClose.Location = new System.Drawing.Point(690, 0);
			this.btnClose.Margin = new System.Windows.Forms.Padding(2);
			this.btnClose.Name = "btnClose";
			this.btnClose.Size = new System.Drawing.Size(75, 33);
			this.btnClose.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnClose.TabIndex = 0;
			this.btnClose.Text = "%schließen";
			this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
			//
			// SuperTabControl1
			//
			this.SuperTabControl1.BackColor = System.Drawing.Color.FromArgb(255, 255, 255);
			this.SuperTabControl1.ControlBox.CloseBox.Name = "";
			this.SuperTabControl1.ControlBox.MenuBox.Name = "";
			this.SuperTabControl1.ControlBox.Name = "";
			this.SuperTabControl1.ControlBox.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
			this.SuperTabControl1.ControlBox.MenuBox,
			this.SuperTabControl1.ControlBox.CloseBox});
			this.SuperTabControl1.Controls.Add(this.SuperTabControlPanel4);
			this.SuperTabControl1.Controls.Add(this.SuperTabControlPanel2);
			this.SuperTabControl1.Controls.Add(this.SuperTabControlPanel3);
			this.SuperTabControl1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.SuperTabControl1.ForeColor = System.Drawing.Color.Black;
			this.SuperTabControl1.Location = new System.Drawing.Point(0, 0);
			this.SuperTabControl1.Margin = new System.Windows.Forms.Padding(2);
			this.SuperTabControl1.Name = "SuperTabControl1";
			this.SuperTabControl1.ReorderTabsEnabled = true;
			this.SuperTabControl1.SelectedTabFont = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold);
			this.SuperTabControl1.SelectedTabIndex = 0;
			this.SuperTabControl1.Size = new System.Drawing.Size(765, 400);
			this.SuperTabControl1.TabFont = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.SuperTabControl1.TabIndex = 4;
			this.SuperTabControl1.Tabs.AddRange(new DevComponents.DotNetBar.BaseItem[] {
			this.stiSystem,
			this.stiSettings,
			this.stiServerLicense});
			this.SuperTabControl1.Text = "SuperTabControl1";
			//
			// SuperTabControlPanel4
			//
			this.SuperTabControlPanel4.Controls.Add(this.pgSystemSettings);
			this.SuperTabControlPanel4.Dock = System.Windows.Forms.DockStyle.Fill;
			this.SuperTabControlPanel4.Location = new System.Drawing.Point(0, 25);
			this.SuperTabControlPanel4.Name = "SuperTabControlPanel4";
			this.SuperTabControlPanel4.Size = new System.Drawing.Size(765, 375);
			this.SuperTabControlPanel4.TabIndex = 0;
			this.SuperTabControlPanel4.TabItem = this.stiSystem;
			//
			// pgSystemSettings
			//
			this.pgSystemSettings.BackColor = System.Drawing.SystemColors.Window;
			this.pgSystemSettings.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pgSystemSettings.Font = new System.Drawing.Font("Arial", 9F);
			this.pgSystemSettings.GridLinesColor = System.Drawing.Color.WhiteSmoke;
			this.pgSystemSettings.Location = new System.Drawing.Point(0, 0);
			this.pgSystemSettings.Margin = new System.Windows.Forms.Padding(2);
			this.pgSystemSettings.Name = "pgSystemSettings";
			this.pgSystemSettings.Padding = new System.Windows.Forms.Padding(10);
			this.pgSystemSettings.Size = new System.Drawing.Size(765, 375);
			this.pgSystemSettings.SubPropertiesDefaultSort = DevComponents.DotNetBar.ePropertySort.NoSort;
			this.pgSystemSettings.TabIndex = 7;
			this.pgSystemSettings.Text = "AdvPropertyGrid1";
			this.pgSystemSettings.ToolbarVisible = false;
			//
			// stiSystem
			//
			this.stiSystem.AttachedControl = this.SuperTabControlPanel4;
			this.stiSystem.GlobalItem = false;
			this.stiSystem.Name = "stiSystem";
			this.stiSystem.Text = "%System";
			//
			// SuperTabControlPanel2
			//
			this.SuperTabControlPanel2.Controls.Add(this.pgUserSettings);
			this.SuperTabControlPanel2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.SuperTabControlPanel2.Location = new System.Drawing.Point(0, 24);
			this.SuperTabControlPanel2.Margin = new System.Windows.Forms.Padding(2);
			this.SuperTabControlPanel2.Name = "SuperTabControlPanel2";
			this.SuperTabControlPanel2.Size = new System.Drawing.Size(765, 376);
			this.SuperTabControlPanel2.TabIndex = 1;
			this.SuperTabControlPanel2.TabItem = this.stiSettings;
			//
			// pgUserSettings
			//
			this.pgUserSettings.BackColor = System.Drawing.SystemColors.Window;
			this.pgUserSettings.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pgUserSettings.Font = new System.Drawing.Font("Arial", 9F);
			this.pgUserSettings.GridLinesColor = System.Drawing.Color.WhiteSmoke;
			this.pgUserSettings.Location = new System.Drawing.Point(0, 0);
			this.pgUserSettings.Margin = new System.Windows.Forms.Padding(2);
			this.pgUserSettings.Name = "pgUserSettings";
			this.pgUserSettings.Padding = new System.Windows.Forms.Padding(10);
			this.pgUserSettings.Size = new System.Drawing.Size(765, 376);
			this.pgUserSettings.SubPropertiesDefaultSort = DevComponents.DotNetBar.ePropertySort.NoSort;
			this.pgUserSettings.TabIndex = 6;
			this.pgUserSettings.Text = "AdvPropertyGrid1";
			this.pgUserSettings.ToolbarVisible = false;
			//
			// stiSettings
			//
			this.stiSettings.AttachedControl = this.SuperTabControlPanel2;
			this.stiSettings.GlobalItem = false;
			this.stiSettings.Name = "stiSettings";
			this.stiSettings.Text = "%Einstellungen";
			//
			// SuperTabControlPanel3
			//
			this.SuperTabControlPanel3.Controls.Add(this.pgServerLicenseSettings);
			this.SuperTabControlPanel3.Dock = System.Windows.Forms.DockStyle.Fill;
			this.SuperTabControlPanel3.Location = new System.Drawing.Point(0, 24);
			this.SuperTabControlPanel3.Name = "SuperTabControlPanel3";
			this.SuperTabControlPanel3.Size = new System.Drawing.Size(652, 215);
			this.SuperTabControlPanel3.TabIndex = 2;
			this.SuperTabControlPanel3.TabItem = this.stiServerLicense;
			//
			// pgServerLicenseSettings
			//
			this.pgServerLicenseSettings.BackColor = System.Drawing.SystemColors.Window;
			this.pgServerLicenseSettings.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pgServerLicenseSettings.Font = new System.Drawing.Font("Arial", 9F);
			this.pgServerLicenseSettings.GridLinesColor = System.Drawing.Color.WhiteSmoke;
			this.pgServerLicenseSettings.Location = new System.Drawing.Point(0, 0);
			this.pgServerLicenseSettings.Margin = new System.Windows.Forms.Padding(2);
			this.pgServerLicenseSettings.Name = "pgServerLicenseSettings";
			this.pgServerLicenseSettings.Padding = new System.Windows.Forms.Padding(10);
			this.pgServerLicenseSettings.Size = new System.Drawing.Size(652, 215);
			this.pgServerLicenseSettings.SubPropertiesDefaultSort = DevComponents.DotNetBar.ePropertySort.NoSort;
			this.pgServerLicenseSettings.TabIndex = 7;
			this.pgServerLicenseSettings.Text = "AdvPropertyGrid1";
			this.pgServerLicenseSettings.ToolbarVisible = false;
			//
			// stiServerLicense
			//
			this.stiServerLicense.AttachedControl = this.SuperTabControlPanel3;
			this.stiServerLicense.GlobalItem = false;
			this.stiServerLicense.Name = "stiServerLicense";
			this.stiServerLicense.Text = "%Serverlizenz";
			//
			// frmApplicationSettings
			//
			this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.CancelButton = this.btnClose;
			this.ClientSize = new System.Drawing.Size(765, 433);
			this.Controls.Add(this.SuperTabControl1);
			this.Controls.Add(this.PanelEx1);
			this.DoubleBuffered = true;
			this.Margin = new System.Windows.Forms.Padding(2);
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "frmApplicationSettings";
			this.Text = "frmApplikationSettings";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmApplicationSettings_FormClosing);
			this.Load += new System.EventHandler(this.frmApplicationSettings_Load);
			this.PanelEx1.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.SuperTabControl1)).EndInit();
			this.SuperTabControl1.ResumeLayout(false);
			this.SuperTabControlPanel4.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.pgSystemSettings)).EndInit();
			this.SuperTabControlPanel2.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.pgUserSettings)).EndInit();
			this.SuperTabControlPanel3.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.pgServerLicenseSettings)).EndInit();
			this.ResumeLayout(false);
		}
	}
}
