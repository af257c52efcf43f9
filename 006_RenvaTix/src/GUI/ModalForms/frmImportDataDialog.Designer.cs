namespace RenvaTix.GUI.ModalForms
{
	public partial class frmImportDataDialog : System.Windows.Forms.Form
	{
		private System.ComponentModel.IContainer components;

		internal DevComponents.DotNetBar.LabelX lblItem;
		internal DevComponents.DotNetBar.Controls.GroupPanel GroupPanel1;
		internal DevComponents.DotNetBar.Controls.GroupPanel GroupPanel2;
		internal DevComponents.DotNetBar.ButtonX btnSelectAccountsChartFile;
		internal DevComponents.DotNetBar.ButtonX btnSelectCalcFile;
		internal DevComponents.DotNetBar.LabelX lblCalcFile;
		internal DevComponents.DotNetBar.LabelX lblAccountsChartFile;
		internal DevComponents.DotNetBar.LabelX lblBookingFile;
		internal DevComponents.DotNetBar.PanelEx pnlTree;
		internal DevComponents.DotNetBar.ButtonX btnPrepare;
		internal DevComponents.DotNetBar.PanelEx PanelEx3;
		internal DevComponents.DotNetBar.PanelEx PanelEx4;
		internal DevComponents.DotNetBar.PanelEx PanelEx6;
		internal DevComponents.DotNetBar.PanelEx PanelEx5;
		internal DevComponents.DotNetBar.Controls.GroupPanel GroupPanel3;
		internal DevComponents.DotNetBar.PanelEx PanelEx12;
		internal DevComponents.DotNetBar.PanelEx PanelEx14;
		internal DevComponents.DotNetBar.Controls.TextBoxX tbASDescription;
		internal DevComponents.DotNetBar.PanelEx PanelEx13;
		internal DevComponents.DotNetBar.Controls.TextBoxX tbASName;
		internal DevComponents.DotNetBar.PanelEx PanelEx11;
		internal DevComponents.DotNetBar.LabelX lblASDescription;
		internal DevComponents.DotNetBar.LabelX lblASName;
		internal DevComponents.DotNetBar.PanelEx PanelEx10;
		internal DevComponents.DotNetBar.ButtonX btnInstallActionset;
		internal DevComponents.DotNetBar.ButtonX btnClose;
		internal DevComponents.DotNetBar.PanelEx PanelEx1;
		internal DevComponents.DotNetBar.Controls.ReflectionImage ASImage;
		internal DevComponents.AdvTree.AdvTree advPositions;
		internal DevComponents.AdvTree.NodeConnector NodeConnector1;
		internal DevComponents.DotNetBar.ElementStyle ElementStyle1;
		internal DevComponents.DotNetBar.PanelEx PanelEx16;
		internal DevComponents.DotNetBar.PanelEx PanelEx7;
		internal DevComponents.DotNetBar.PanelEx PanelEx2;
		internal DevComponents.AdvTree.AdvTree AdvKP;
		internal DevComponents.AdvTree.NodeConnector NodeConnector2;
		internal DevComponents.DotNetBar.ElementStyle ElementStyle2;
		internal DevComponents.DotNetBar.SuperTabControl SuperTabCtrl;
		internal DevComponents.DotNetBar.SuperTabControlPanel SuperTabControlPanel1;
		internal DevComponents.DotNetBar.SuperTabItem tiKonten;
		internal DevComponents.DotNetBar.SuperTabControlPanel SuperTabControlPanel2;
		internal DevComponents.DotNetBar.SuperTabItem tiPositionen;
		internal DevComponents.DotNetBar.ButtonX btnSelectBookingFile;
		internal DevComponents.DotNetBar.ElementStyle ElementStyle3;
		internal DevComponents.DotNetBar.ElementStyle ElementStyle4;
		internal DevComponents.DotNetBar.PanelEx PanelEx8;
		internal DevComponents.DotNetBar.PanelEx PanelEx9;
		internal DevComponents.DotNetBar.PanelEx PanelEx15;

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
			this.GroupPanel1 = new DevComponents.DotNetBar.Controls.GroupPanel();
			this.PanelEx6 = new DevComponents.DotNetBar.PanelEx();
			this.btnSelectCalcFile = new DevComponents.DotNetBar.ButtonX();
			this.lblCalcFile = new DevComponents.DotNetBar.LabelX();
			this.PanelEx7 = new DevComponents.DotNetBar.PanelEx();
			this.PanelEx5 = new DevComponents.DotNetBar.PanelEx();
			this.lblAccountsChartFile = new DevComponents.DotNetBar.LabelX();
			this.btnSelectAccountsChartFile = new DevComponents.DotNetBar.ButtonX();
			this.PanelEx2 = new DevComponents.DotNetBar.PanelEx();
			this.PanelEx4 = new DevComponents.DotNetBar.PanelEx();
			this.btnSelectBookingFile = new DevComponents.DotNetBar.ButtonX();
			this.lblBookingFile = new DevComponents.DotNetBar.LabelX();
			this.GroupPanel2 = new DevComponents.DotNetBar.Controls.GroupPanel();
			this.pnlTree = new DevComponents.DotNetBar.PanelEx();
			this.SuperTabCtrl = new DevComponents.DotNetBar.SuperTabControl();
			this.SuperTabControlPanel1 = new DevComponents.DotNetBar.SuperTabControlPanel();
			this.AdvKP = new DevComponents.AdvTree.AdvTree();
			this.NodeConnector2 = new DevComponents.AdvTree.NodeConnector();
			this.ElementStyle2 = new DevComponents.DotNetBar.ElementStyle();
			this.ElementStyle3 = new DevComponents.DotNetBar.ElementStyle();
			this.tiKonten = new DevComponents.DotNetBar.SuperTabItem();
			this.SuperTabControlPanel2 = new DevComponents.DotNetBar.SuperTabControlPanel();
			this.advPositions = new DevComponents.AdvTree.AdvTree();
			this.NodeConnector1 = new DevComponents.AdvTree.NodeConnector();
			this.ElementStyle1 = new DevComponents.DotNetBar.ElementStyle();
			this.ElementStyle4 = new DevComponents.DotNetBar.ElementStyle();
			this.tiPositionen = new DevComponents.DotNetBar.SuperTabItem();
			this.PanelEx3 = new DevComponents.DotNetBar.PanelEx();
			this.btnPrepare = new DevComponents.DotNetBar.ButtonX();
			this.GroupPanel3 = new DevComponents.DotNetBar.Controls.GroupPanel();
			this.PanelEx12 = new DevComponents.DotNetBar.PanelEx();
			this.PanelEx14 = new DevComponents.DotNetBar.PanelEx();
			this.tbASDescription = new DevComponents.DotNetBar.Controls.TextBoxX();
			this.PanelEx13 = new DevComponents.DotNetBar.PanelEx();
			this.tbASName = new DevComponents.DotNetBar.Controls.TextBoxX();
			this.PanelEx11 = new DevComponents.DotNetBar.PanelEx();
			this.lblASDescription = new DevComponents.DotNetBar.LabelX();
			this.lblASName = new DevComponents.DotNetBar.LabelX();
			this.PanelEx1 = new DevComponents.DotNetBar.PanelEx();
			this.ASImage = new DevComponents.DotNetBar.Controls.ReflectionImage();
			this.PanelEx16 = new DevComponents.DotNetBar.PanelEx();
			this.PanelEx10 = new DevComponents.DotNetBar.PanelEx();
			this.btnInstallActionset = new DevComponents.DotNetBar.ButtonX();
			this.btnClose = new DevComponents.DotNetBar.ButtonX();
			this.lblItem = new DevComponents.DotNetBar.LabelX();
			this.PanelEx8 = new DevComponents.DotNetBar.PanelEx();
			this.PanelEx9 = new DevComponents.DotNetBar.PanelEx();
			this.PanelEx15 = new DevComponents.DotNetBar.PanelEx();
			this.GroupPanel1.SuspendLayout();
			this.PanelEx6.SuspendLayout();
			this.PanelEx5.SuspendLayout();
			this.PanelEx4.SuspendLayout();
			this.GroupPanel2.SuspendLayout();
			this.pnlTree.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.SuperTabCtrl)).BeginInit();
			this.SuperTabCtrl.SuspendLayout();
			this.SuperTabControlPanel1.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.AdvKP)).BeginInit();
			this.SuperTabControlPanel2.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.advPositions)).BeginInit();
			this.PanelEx3.SuspendLayout();
			this.GroupPanel3.SuspendLayout();
			this.PanelEx12.SuspendLayout();
			this.PanelEx14.SuspendLayout();
			this.PanelEx13.SuspendLayout();
			this.PanelEx11.SuspendLayout();
			this.PanelEx1.SuspendLayout();
			this.PanelEx10.SuspendLayout();
			this.PanelEx8.SuspendLayout();
			this.PanelEx9.SuspendLayout();
			this.PanelEx15.SuspendLayout();
			this.SuspendLayout();
			// 
			// GroupPanel1
			// 
			this.GroupPanel1.BackColor = System.Drawing.Color.FromArgb(255, 255, 255);
			this.GroupPanel1.CanvasColor = System.Drawing.Color.Empty;
			this.GroupPanel1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
			this.GroupPanel1.Controls.Add(this.PanelEx6);
			this.GroupPanel1.Controls.Add(this.PanelEx7);
			this.GroupPanel1.Controls.Add(this.PanelEx5);
			this.GroupPanel1.Controls.Add(this.PanelEx2);
			this.GroupPanel1.Controls.Add(this.PanelEx4);
			this.GroupPanel1.DisabledBackColor = System.Drawing.Color.Empty;
			this.GroupPanel1.Dock = System.Windows.Forms.DockStyle.Top;
			this.GroupPanel1.Location = new System.Drawing.Point(4, 4);
			this.GroupPanel1.Name = "GroupPanel1";
			this.GroupPanel1.Padding = new System.Windows.Forms.Padding(5);
			this.GroupPanel1.Size = new System.Drawing.Size(740, 143);
			this.GroupPanel1.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
			this.GroupPanel1.Style.BackColorGradientAngle = 90;
			this.GroupPanel1.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.GroupPanel1.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.GroupPanel1.Style.BorderBottomWidth = 1;
			this.GroupPanel1.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.GroupPanel1.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.GroupPanel1.Style.BorderLeftWidth = 1;
			this.GroupPanel1.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.GroupPanel1.Style.BorderRightWidth = 1;
			this.GroupPanel1.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.GroupPanel1.Style.BorderTopWidth = 1;
			this.GroupPanel1.Style.CornerDiameter = 4;
			this.GroupPanel1.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded;
			this.GroupPanel1.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center;
			this.GroupPanel1.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.GroupPanel1.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near;
			this.GroupPanel1.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.GroupPanel1.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.GroupPanel1.TabIndex = 29;
			this.GroupPanel1.Text = "%Schnittstellendateien";
			// 
			// PanelEx6
			// 
			this.PanelEx6.CanvasColor = System.Drawing.SystemColors.Control;
			this.PanelEx6.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx6.Controls.Add(this.btnSelectCalcFile);
			this.PanelEx6.Controls.Add(this.lblCalcFile);
			this.PanelEx6.DisabledBackColor = System.Drawing.Color.Empty;
			this.PanelEx6.Dock = System.Windows.Forms.DockStyle.Top;
			this.PanelEx6.Location = new System.Drawing.Point(5, 83);
			this.PanelEx6.Name = "PanelEx6";
			this.PanelEx6.Padding = new System.Windows.Forms.Padding(2, 4, 4, 4);
			this.PanelEx6.Size = new System.Drawing.Size(724, 34);
			this.PanelEx6.Style.Alignment = System.Drawing.StringAlignment.Center;
			this.PanelEx6.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx6.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
			this.PanelEx6.Style.BorderColor.Color = System.Drawing.SystemColors.ControlLight;
			this.PanelEx6.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx6.Style.GradientAngle = 90;
			this.PanelEx6.TabIndex = 23;
			this.PanelEx6.Text = "PanelEx6";
			// 
			// btnSelectCalcFile
			// 
			this.btnSelectCalcFile.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btnSelectCalcFile.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnSelectCalcFile.Dock = System.Windows.Forms.DockStyle.Right;
			this.btnSelectCalcFile.Image = RenvaTix.Properties.Resources.Application16;
			this.btnSelectCalcFile.ImageTextSpacing = 5;
			this.btnSelectCalcFile.Location = new System.Drawing.Point(686, 4);
			this.btnSelectCalcFile.Name = "btnSelectCalcFile";
			this.btnSelectCalcFile.Size = new System.Drawing.Size(34, 26);
			this.btnSelectCalcFile.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnSelectCalcFile.TabIndex = 7;
			this.btnSelectCalcFile.TextAlignment = DevComponents.DotNetBar.eButtonTextAlignment.Center;
			this.btnSelectCalcFile.Click += new System.EventHandler(this.btnSelectFile_Click);
			// 
			// lblCalcFile
			// 
			this.lblCalcFile.BackgroundStyle.BorderColor = System.Drawing.Color.Black;
			this.lblCalcFile.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.lblCalcFile.Dock = System.Windows.Forms.DockStyle.Fill;
			this.lblCalcFile.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.lblCalcFile.Image = RenvaTix.Properties.Resources.Application16;
			this.lblCalcFile.ImageTextSpacing = 5;
			this.lblCalcFile.Location = new System.Drawing.Point(2, 4);
			this.lblCalcFile.Name = "lblCalcFile";
			this.lblCalcFile.Size = new System.Drawing.Size(718, 26);
			this.lblCalcFile.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.lblCalcFile.TabIndex = 5;
			this.lblCalcFile.Text = "%Positionskalkulationsdatei";
			// 
			// PanelEx7
			// 
			this.PanelEx7.CanvasColor = System.Drawing.SystemColors.Control;
			this.PanelEx7.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx7.DisabledBackColor = System.Drawing.Color.Empty;
			this.PanelEx7.Dock = System.Windows.Forms.DockStyle.Top;
			this.PanelEx7.Location = new System.Drawing.Point(5, 78);
			this.PanelEx7.Name = "PanelEx7";
			this.PanelEx7.Size = new System.Drawing.Size(724, 5);
			this.PanelEx7.Style.Alignment = System.Drawing.StringAlignment.Center;
			this.PanelEx7.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx7.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx7.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx7.Style.GradientAngle = 90;
			this.PanelEx7.TabIndex = 62;
			// 
			// PanelEx5
			// 
			this.PanelEx5.CanvasColor = System.Drawing.SystemColors.Control;
			this.PanelEx5.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx5.Controls.Add(this.lblAccountsChartFile);
			this.PanelEx5.Controls.Add(this.btnSelectAccountsChartFile);
			this.PanelEx5.DisabledBackColor = System.Drawing.Color.Empty;
			this.PanelEx5.Dock = System.Windows.Forms.DockStyle.Top;
			this.PanelEx5.Location = new System.Drawing.Point(5, 44);
			this.PanelEx5.Name = "PanelEx5";
			this.PanelEx5.Padding = new System.Windows.Forms.Padding(2, 4, 4, 4);
			this.PanelEx5.Size = new System.Drawing.Size(724, 34);
			this.PanelEx5.Style.Alignment = System.Drawing.StringAlignment.Center;
			this.PanelEx5.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx5.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
			this.PanelEx5.Style.BorderColor.Color = System.Drawing.SystemColors.ControlLight;
			this.PanelEx5.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx5.Style.GradientAngle = 90;
			this.PanelEx5.TabIndex = 19;
			this.PanelEx5.Text = "PanelEx5";
			// 
			// lblAccountsChartFile
			// 
			this.lblAccountsChartFile.BackgroundStyle.BorderColor = System.Drawing.Color.Black;
			this.lblAccountsChartFile.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.lblAccountsChartFile.Dock = System.Windows.Forms.DockStyle.Fill;
			this.lblAccountsChartFile.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.lblAccountsChartFile.Image = RenvaTix.Properties.Resources.Application16;
			this.lblAccountsChartFile.ImageTextSpacing = 5;
			this.lblAccountsChartFile.Location = new System.Drawing.Point(2, 4);
			this.lblAccountsChartFile.Name = "lblAccountsChartFile";
			this.lblAccountsChartFile.Size = new System.Drawing.Size(684, 26);
			this.lblAccountsChartFile.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.lblAccountsChartFile.TabIndex = 4;
			this.lblAccountsChartFile.Text = "%Kontenplandatei";
			// 
			// btnSelectAccountsChartFile
			// 
			this.btnSelectAccountsChartFile.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btnSelectAccountsChartFile.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnSelectAccountsChartFile.Dock = System.Windows.Forms.DockStyle.Right;
			this.btnSelectAccountsChartFile.Image = RenvaTix.Properties.Resources.Application16;
			this.btnSelectAccountsChartFile.ImageTextSpacing = 5;
			this.btnSelectAccountsChartFile.Location = new System.Drawing.Point(686, 4);
			this.btnSelectAccountsChartFile.Name = "btnSelectAccountsChartFile";
			this.btnSelectAccountsChartFile.Size = new System.Drawing.Size(34, 26);
			this.btnSelectAccountsChartFile.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnSelectAccountsChartFile.TabIndex = 8;
			this.btnSelectAccountsChartFile.TextAlignment = DevComponents.DotNetBar.eButtonTextAlignment.Center;
			this.btnSelectAccountsChartFile.Click += new System.EventHandler(this.btnSelectFile_Click);
			// 
			// PanelEx2
			// 
			this.PanelEx2.CanvasColor = System.Drawing.SystemColors.Control;
			this.PanelEx2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx2.DisabledBackColor = System.Drawing.Color.Empty;
			this.PanelEx2.Dock = System.Windows.Forms.DockStyle.Top;
			this.PanelEx2.Location = new System.Drawing.Point(5, 39);
			this.PanelEx2.Name = "PanelEx2";
			this.PanelEx2.Size = new System.Drawing.Size(724, 5);
			this.PanelEx2.Style.Alignment = System.Drawing.StringAlignment.Center;
			this.PanelEx2.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx2.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx2.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx2.Style.GradientAngle = 90;
			this.PanelEx2.TabIndex = 52;
			// 
			// PanelEx4
			// 
			this.PanelEx4.CanvasColor = System.Drawing.SystemColors.Control;
			this.PanelEx4.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx4.Controls.Add(this.btnSelectBookingFile);
			this.PanelEx4.Controls.Add(this.lblBookingFile);
			this.PanelEx4.DisabledBackColor = System.Drawing.Color.Empty;
			this.PanelEx4.Dock = System.Windows.Forms.DockStyle.Top;
			this.PanelEx4.Location = new System.Drawing.Point(5, 5);
			this.PanelEx4.Name = "PanelEx4";
			this.PanelEx4.Padding = new System.Windows.Forms.Padding(2, 4, 4, 4);
			this.PanelEx4.Size = new System.Drawing.Size(724, 34);
			this.PanelEx4.Style.Alignment = System.Drawing.StringAlignment.Center;
			this.PanelEx4.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx4.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
			this.PanelEx4.Style.BorderColor.Color = System.Drawing.SystemColors.ControlLight;
			this.PanelEx4.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx4.Style.GradientAngle = 90;
			this.PanelEx4.TabIndex = 15;
			this.PanelEx4.Text = "PanelEx4";
			// 
			// btnSelectBookingFile
			// 
			this.btnSelectBookingFile.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btnSelectBookingFile.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnSelectBookingFile.Dock = System.Windows.Forms.DockStyle.Right;
			this.btnSelectBookingFile.Image = RenvaTix.Properties.Resources.Application16;
			this.btnSelectBookingFile.ImageTextSpacing = 5;
			this.btnSelectBookingFile.Location = new System.Drawing.Point(686, 4);
			this.btnSelectBookingFile.Name = "btnSelectBookingFile";
			this.btnSelectBookingFile.Size = new System.Drawing.Size(34, 26);
			this.btnSelectBookingFile.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnSelectBookingFile.TabIndex = 43;
			this.btnSelectBookingFile.TextAlignment = DevComponents.DotNetBar.eButtonTextAlignment.Center;
			this.btnSelectBookingFile.Click += new System.EventHandler(this.btnSelectFile_Click);
			// 
			// lblBookingFile
			// 
			this.lblBookingFile.BackgroundStyle.BorderColor = System.Drawing.Color.Black;
			this.lblBookingFile.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.lblBookingFile.Dock = System.Windows.Forms.DockStyle.Fill;
			this.lblBookingFile.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.lblBookingFile.Image = RenvaTix.Properties.Resources.Application16;
			this.lblBookingFile.ImageTextSpacing = 5;
			this.lblBookingFile.Location = new System.Drawing.Point(2, 4);
			this.lblBookingFile.Name = "lblBookingFile";
			this.lblBookingFile.Size = new System.Drawing.Size(718, 26);
			this.lblBookingFile.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.lblBookingFile.TabIndex = 3;
			this.lblBookingFile.Text = "%Buchungsdatei";
			// 
			// GroupPanel2
			// 
			this.GroupPanel2.BackColor = System.Drawing.Color.FromArgb(255, 255, 255);
			this.GroupPanel2.CanvasColor = System.Drawing.SystemColors.Control;
			this.GroupPanel2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
			this.GroupPanel2.Controls.Add(this.pnlTree);
			this.GroupPanel2.DisabledBackColor = System.Drawing.Color.Empty;
			this.GroupPanel2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.GroupPanel2.Location = new System.Drawing.Point(4, 4);
			this.GroupPanel2.Name = "GroupPanel2";
			this.GroupPanel2.Padding = new System.Windows.Forms.Padding(5, 0, 5, 5);
			this.GroupPanel2.Size = new System.Drawing.Size(740, 311);
			this.GroupPanel2.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
			this.GroupPanel2.Style.BackColorGradientAngle = 90;
			this.GroupPanel2.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.GroupPanel2.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.GroupPanel2.Style.BorderBottomWidth = 1;
			this.GroupPanel2.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.GroupPanel2.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.GroupPanel2.Style.BorderLeftWidth = 1;
			this.GroupPanel2.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.GroupPanel2.Style.BorderRightWidth = 1;
			this.GroupPanel2.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.GroupPanel2.Style.BorderTopWidth = 1;
			this.GroupPanel2.Style.CornerDiameter = 4;
			this.GroupPanel2.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded;
			this.GroupPanel2.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center;
			this.GroupPanel2.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.GroupPanel2.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near;
			this.GroupPanel2.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.GroupPanel2.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.GroupPanel2.TabIndex = 30;
			this.GroupPanel2.Text = "%Preview";
			// 
			// pnlTree
			// 
			this.pnlTree.CanvasColor = System.Drawing.SystemColors.Control;
			this.pnlTree.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.pnlTree.Controls.Add(this.SuperTabCtrl);
			this.pnlTree.Controls.Add(this.PanelEx3);
			this.pnlTree.DisabledBackColor = System.Drawing.Color.Empty;
			this.pnlTree.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pnlTree.Location = new System.Drawing.Point(5, 0);
			this.pnlTree.Name = "pnlTree";
			this.pnlTree.Size = new System.Drawing.Size(724, 285);
			this.pnlTree.Style.Alignment = System.Drawing.StringAlignment.Center;
			this.pnlTree.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.pnlTree.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
			this.pnlTree.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.pnlTree.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.pnlTree.Style.GradientAngle = 90;
			this.pnlTree.TabIndex = 0;
			// 
			// SuperTabCtrl
			// 
			this.SuperTabCtrl.BackColor = System.Drawing.Color.FromArgb(255, 255, 255);
			this.SuperTabCtrl.ControlBox.CloseBox.Name = "";
			this.SuperTabCtrl.ControlBox.MenuBox.Name = "";
			this.SuperTabCtrl.ControlBox.Name = "";
			this.SuperTabCtrl.ControlBox.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
			this.SuperTabCtrl.ControlBox.MenuBox,
			this.SuperTabCtrl.ControlBox.CloseBox});
			this.SuperTabCtrl.Controls.Add(this.SuperTabControlPanel2);
			this.SuperTabCtrl.Controls.Add(this.SuperTabControlPanel1);
			this.SuperTabCtrl.Dock = System.Windows.Forms.DockStyle.Fill;
			this.SuperTabCtrl.ForeColor = System.Drawing.Color.Black;
			this.SuperTabCtrl.Location = new System.Drawing.Point(0, 26);
			this.SuperTabCtrl.Name = "SuperTabCtrl";
			this.SuperTabCtrl.ReorderTabsEnabled = true;
			this.SuperTabCtrl.SelectedTabFont = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold);
			this.SuperTabCtrl.SelectedTabIndex = 0;
			this.SuperTabCtrl.Size = new System.Drawing.Size(724, 259);
			this.SuperTabCtrl.TabFont = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.SuperTabCtrl.TabIndex = 28;
			this.SuperTabCtrl.Tabs.AddRange(new DevComponents.DotNetBar.BaseItem[] {
			this.tiKonten,
			this.tiPositionen});
			this.SuperTabCtrl.Text = "SuperTabControl1";
			// 
			// SuperTabControlPanel1
			// 
			this.SuperTabControlPanel1.Controls.Add(this.AdvKP);
			this.SuperTabControlPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.SuperTabControlPanel1.Location = new System.Drawing.Point(0, 25);
			this.SuperTabControlPanel1.Name = "SuperTabControlPanel1";
			this.SuperTabControlPanel1.Size = new System.Drawing.Size(724, 234);
			this.SuperTabControlPanel1.TabIndex = 1;
			this.SuperTabControlPanel1.TabItem = this.tiKonten;
			// 
			// AdvKP
			// 
			this.AdvKP.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline;
			this.AdvKP.BackColor = System.Drawing.SystemColors.Window;
			this.AdvKP.BackgroundStyle.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.AdvKP.BackgroundStyle.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.AdvKP.BackgroundStyle.Class = "TreeBorderKey";
			this.AdvKP.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.AdvKP.Dock = System.Windows.Forms.DockStyle.Fill;
			this.AdvKP.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
			this.AdvKP.Location = new System.Drawing.Point(0, 0);
			this.AdvKP.Name = "AdvKP";
			this.AdvKP.NodesConnector = this.NodeConnector2;
			this.AdvKP.NodeStyle = this.ElementStyle2;
			this.AdvKP.NodeStyleSelected = this.ElementStyle3;
			this.AdvKP.PathSeparator = ";";
			this.AdvKP.Size = new System.Drawing.Size(724, 234);
			this.AdvKP.Styles.Add(this.ElementStyle2);
			this.AdvKP.Styles.Add(this.ElementStyle3);
			this.AdvKP.TabIndex = 16;
			this.AdvKP.Text = "AdvTree1";
			// 
			// NodeConnector2
			// 
			this.NodeConnector2.LineColor = System.Drawing.SystemColors.ControlText;
			// 
			// ElementStyle2
			// 
			this.ElementStyle2.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.ElementStyle2.Name = "ElementStyle2";
			this.ElementStyle2.TextColor = System.Drawing.SystemColors.ControlText;
			// 
			// ElementStyle3
			// 
			this.ElementStyle3.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.ElementStyle3.Name = "ElementStyle3";
			this.ElementStyle3.TextColor = System.Drawing.Color.White;
			// 
			// tiKonten
			// 
			this.tiKonten.AttachedControl = this.SuperTabControlPanel1;
			this.tiKonten.GlobalItem = false;
			this.tiKonten.Name = "tiKonten";
			this.tiKonten.Text = "%Kontenplan";
			// 
			// SuperTabControlPanel2
			// 
			this.SuperTabControlPanel2.Controls.Add(this.advPositions);
			this.SuperTabControlPanel2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.SuperTabControlPanel2.Location = new System.Drawing.Point(0, 25);
			this.SuperTabControlPanel2.Name = "SuperTabControlPanel2";
			this.SuperTabControlPanel2.Size = new System.Drawing.Size(724, 234);
			this.SuperTabControlPanel2.TabIndex = 2;
			this.SuperTabControlPanel2.TabItem = this.tiPositionen;
			// 
			// advPositions
			// 
			this.advPositions.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline;
			this.advPositions.BackColor = System.Drawing.SystemColors.Window;
			this.advPositions.BackgroundStyle.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.advPositions.BackgroundStyle.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.advPositions.BackgroundStyle.Class = "TreeBorderKey";
			this.advPositions.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.advPositions.Dock = System.Windows.Forms.DockStyle.Fill;
			this.advPositions.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
			this.advPositions.Location = new System.Drawing.Point(0, 0);
			this.advPositions.Name = "advPositions";
			this.advPositions.NodesConnector = this.NodeConnector1;
			this.advPositions.NodeStyle = this.ElementStyle1;
			this.advPositions.NodeStyleSelected = this.ElementStyle4;
			this.advPositions.PathSeparator = ";";
			this.advPositions.Size = new System.Drawing.Size(724, 234);
			this.advPositions.Styles.Add(this.ElementStyle1);
			this.advPositions.Styles.Add(this.ElementStyle4);
			this.advPositions.TabIndex = 15;
			this.advPositions.Text = "AdvTree1";
			// 
			// NodeConnector1
			// 
			this.NodeConnector1.LineColor = System.Drawing.SystemColors.ControlText;
			// 
			// ElementStyle1
			// 
			this.ElementStyle1.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.ElementStyle1.Name = "ElementStyle1";
			this.ElementStyle1.TextColor = System.Drawing.SystemColors.ControlText;
			// 
			// ElementStyle4
			// 
			this.ElementStyle4.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.ElementStyle4.Name = "ElementStyle4";
			this.ElementStyle4.TextColor = System.Drawing.Color.White;
			// 
			// tiPositionen
			// 
			this.tiPositionen.AttachedControl = this.SuperTabControlPanel2;
			this.tiPositionen.GlobalItem = false;
			this.tiPositionen.Name = "tiPositionen";
			this.tiPositionen.Text = "%Positionen";
			// 
			// PanelEx3
			// 
			this.PanelEx3.CanvasColor = System.Drawing.SystemColors.Control;
			this.PanelEx3.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx3.Controls.Add(this.btnPrepare);
			this.PanelEx3.DisabledBackColor = System.Drawing.Color.Empty;
			this.PanelEx3.Dock = System.Windows.Forms.DockStyle.Top;
			this.PanelEx3.Location = new System.Drawing.Point(0, 0);
			this.PanelEx3.Name = "PanelEx3";
			this.PanelEx3.Padding = new System.Windows.Forms.Padding(0, 0, 4, 0);
			this.PanelEx3.Size = new System.Drawing.Size(724, 26);
			this.PanelEx3.Style.Alignment = System.Drawing.StringAlignment.Center;
			this.PanelEx3.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx3.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx3.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx3.Style.GradientAngle = 90;
			this.PanelEx3.TabIndex = 11;
			// 
			// btnPrepare
			// 
			this.btnPrepare.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btnPrepare.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnPrepare.Dock = System.Windows.Forms.DockStyle.Right;
			this.btnPrepare.Enabled = false;
			this.btnPrepare.Image = RenvaTix.Properties.Resources.Application16;
			this.btnPrepare.ImageTextSpacing = 5;
			this.btnPrepare.Location = new System.Drawing.Point(603, 0);
			this.btnPrepare.Name = "btnPrepare";
			this.btnPrepare.Size = new System.Drawing.Size(117, 26);
			this.btnPrepare.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnPrepare.TabIndex = 10;
			this.btnPrepare.Text = "%Vorbereiten";
			this.btnPrepare.TextAlignment = DevComponents.DotNetBar.eButtonTextAlignment.Center;
			this.btnPrepare.Click += new System.EventHandler(this.btnPrepare_Click);
			// 
			// GroupPanel3
			// 
			this.GroupPanel3.BackColor = System.Drawing.Color.FromArgb(255, 255, 255);
			this.GroupPanel3.CanvasColor = System.Drawing.SystemColors.Control;
			this.GroupPanel3.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
			this.GroupPanel3.Controls.Add(this.PanelEx12);
			this.GroupPanel3.Controls.Add(this.PanelEx11);
			this.GroupPanel3.Controls.Add(this.PanelEx1);
			this.GroupPanel3.Controls.Add(this.PanelEx16);
			this.GroupPanel3.DisabledBackColor = System.Drawing.Color.Empty;
			this.GroupPanel3.Dock = System.Windows.Forms.DockStyle.Top;
			this.GroupPanel3.Location = new System.Drawing.Point(4, 4);
			this.GroupPanel3.Name = "GroupPanel3";
			this.GroupPanel3.Padding = new System.Windows.Forms.Padding(0, 0, 5, 5);
			this.GroupPanel3.Size = new System.Drawing.Size(740, 78);
			this.GroupPanel3.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
			this.GroupPanel3.Style.BackColorGradientAngle = 90;
			this.GroupPanel3.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.GroupPanel3.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.GroupPanel3.Style.BorderBottomWidth = 1;
			this.GroupPanel3.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.GroupPanel3.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.GroupPanel3.Style.BorderLeftWidth = 1;
			this.GroupPanel3.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.GroupPanel3.Style.BorderRightWidth = 1;
			this.GroupPanel3.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.GroupPanel3.Style.BorderTopWidth = 1;
			this.GroupPanel3.Style.CornerDiameter = 4;
			this.GroupPanel3.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded;
			this.GroupPanel3.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center;
			this.GroupPanel3.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.GroupPanel3.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near;
			this.GroupPanel3.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.GroupPanel3.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.GroupPanel3.TabIndex = 34;
			this.GroupPanel3.Text = "%Datenset";
			// 
			// PanelEx12
			// 
			this.PanelEx12.CanvasColor = System.Drawing.SystemColors.Control;
			this.PanelEx12.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx12.Controls.Add(this.PanelEx14);
			this.PanelEx12.Controls.Add(this.PanelEx13);
			this.PanelEx12.DisabledBackColor = System.Drawing.Color.Empty;
			this.PanelEx12.Dock = System.Windows.Forms.DockStyle.Fill;
			this.PanelEx12.Location = new System.Drawing.Point(120, 5);
			this.PanelEx12.Name = "PanelEx12";
			this.PanelEx12.Size = new System.Drawing.Size(609, 47);
			this.PanelEx12.Style.Alignment = System.Drawing.StringAlignment.Center;
			this.PanelEx12.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx12.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx12.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx12.Style.GradientAngle = 90;
			this.PanelEx12.TabIndex = 4;
			// 
			// PanelEx14
			// 
			this.PanelEx14.CanvasColor = System.Drawing.SystemColors.Control;
			this.PanelEx14.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx14.Controls.Add(this.tbASDescription);
			this.PanelEx14.DisabledBackColor = System.Drawing.Color.Empty;
			this.PanelEx14.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.PanelEx14.Location = new System.Drawing.Point(0, 27);
			this.PanelEx14.Name = "PanelEx14";
			this.PanelEx14.Size = new System.Drawing.Size(609, 20);
			this.PanelEx14.Style.Alignment = System.Drawing.StringAlignment.Center;
			this.PanelEx14.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx14.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx14.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx14.Style.GradientAngle = 90;
			this.PanelEx14.TabIndex = 4;
			this.PanelEx14.Text = "PanelEx14";
			// 
			// tbASDescription
			// 
			this.tbASDescription.BackColor = System.Drawing.Color.White;
			this.tbASDescription.Border.Class = "TextBoxBorder";
			this.tbASDescription.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.tbASDescription.DisabledBackColor = System.Drawing.Color.White;
			this.tbASDescription.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tbASDescription.ForeColor = System.Drawing.Color.Black;
			this.tbASDescription.Location = new System.Drawing.Point(0, 0);
			this.tbASDescription.Name = "tbASDescription";
			this.tbASDescription.PreventEnterBeep = true;
			this.tbASDescription.Size = new System.Drawing.Size(609, 20);
			this.tbASDescription.TabIndex = 16;
			this.tbASDescription.Visible = false;
			// 
			// PanelEx13
			// 
			this.PanelEx13.CanvasColor = System.Drawing.SystemColors.Control;
			this.PanelEx13.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx13.Controls.Add(this.tbASName);
			this.PanelEx13.DisabledBackColor = System.Drawing.Color.Empty;
			this.PanelEx13.Dock = System.Windows.Forms.DockStyle.Top;
			this.PanelEx13.Location = new System.Drawing.Point(0, 0);
			this.PanelEx13.Name = "PanelEx13";
			this.PanelEx13.Size = new System.Drawing.Size(609, 20);
			this.PanelEx13.Style.Alignment = System.Drawing.StringAlignment.Center;
			this.PanelEx13.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx13.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx13.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx13.Style.GradientAngle = 90;
			this.PanelEx13.TabIndex = 0;
			this.PanelEx13.Text = "PanelEx13";
			// 
			// tbASName
			// 
			this.tbASName.BackColor = System.Drawing.Color.White;
			this.tbASName.Border.Class = "TextBoxBorder";
			this.tbASName.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.tbASName.DisabledBackColor = System.Drawing.Color.White;
			this.tbASName.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tbASName.Enabled = false;
			this.tbASName.ForeColor = System.Drawing.Color.Black;
			this.tbASName.Location = new System.Drawing.Point(0, 0);
			this.tbASName.Name = "tbASName";
			this.tbASName.PreventEnterBeep = true;
			this.tbASName.Size = new System.Drawing.Size(609, 20);
			this.tbASName.TabIndex = 16;
			this.tbASName.Visible = false;
			this.tbASName.KeyUp += new System.Windows.Forms.KeyEventHandler(this.tbASName_KeyUp);
			// 
			// PanelEx11
			// 
			this.PanelEx11.CanvasColor = System.Drawing.SystemColors.Control;
			this.PanelEx11.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx11.Controls.Add(this.lblASDescription);
			this.PanelEx11.Controls.Add(this.lblASName);
			this.PanelEx11.DisabledBackColor = System.Drawing.Color.Empty;
			this.PanelEx11.Dock = System.Windows.Forms.DockStyle.Left;
			this.PanelEx11.Location = new System.Drawing.Point(44, 5);
			this.PanelEx11.Name = "PanelEx11";
			this.PanelEx11.Size = new System.Drawing.Size(76, 47);
			this.PanelEx11.Style.Alignment = System.Drawing.StringAlignment.Center;
			this.PanelEx11.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx11.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx11.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx11.Style.GradientAngle = 90;
			this.PanelEx11.TabIndex = 0;
			// 
			// lblASDescription
			// 
			this.lblASDescription.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.lblASDescription.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.lblASDescription.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.lblASDescription.ImageTextSpacing = 5;
			this.lblASDescription.Location = new System.Drawing.Point(0, 27);
			this.lblASDescription.Name = "lblASDescription";
			this.lblASDescription.Size = new System.Drawing.Size(76, 20);
			this.lblASDescription.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.lblASDescription.TabIndex = 16;
			this.lblASDescription.Text = "%Beschreibung:";
			// 
			// lblASName
			// 
			this.lblASName.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.lblASName.Dock = System.Windows.Forms.DockStyle.Top;
			this.lblASName.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.lblASName.ImageTextSpacing = 5;
			this.lblASName.Location = new System.Drawing.Point(0, 0);
			this.lblASName.Name = "lblASName";
			this.lblASName.Size = new System.Drawing.Size(76, 20);
			this.lblASName.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.lblASName.TabIndex = 15;
			this.lblASName.Text = "%Name:";
			// 
			// PanelEx1
			// 
			this.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
			this.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx1.Controls.Add(this.ASImage);
			this.PanelEx1.DisabledBackColor = System.Drawing.Color.Empty;
			this.PanelEx1.Dock = System.Windows.Forms.DockStyle.Left;
			this.PanelEx1.Location = new System.Drawing.Point(0, 5);
			this.PanelEx1.Name = "PanelEx1";
			this.PanelEx1.Size = new System.Drawing.Size(44, 47);
			this.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center;
			this.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx1.Style.GradientAngle = 90;
			this.PanelEx1.TabIndex = 8;
			// 
			// ASImage
			// 
			this.ASImage.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.ASImage.BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center;
			this.ASImage.Dock = System.Windows.Forms.DockStyle.Top;
			this.ASImage.Image = RenvaTix.Properties.Resources.Application24;
			this.ASImage.Location = new System.Drawing.Point(0, 0);
			this.ASImage.Name = "ASImage";
			this.ASImage.ReflectionEnabled = false;
			this.ASImage.Size = new System.Drawing.Size(44, 30);
			this.ASImage.TabIndex = 12;
			// 
			// PanelEx16
			// 
			this.PanelEx16.CanvasColor = System.Drawing.SystemColors.Control;
			this.PanelEx16.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx16.DisabledBackColor = System.Drawing.Color.Empty;
			this.PanelEx16.Dock = System.Windows.Forms.DockStyle.Top;
			this.PanelEx16.Location = new System.Drawing.Point(0, 0);
			this.PanelEx16.Name = "PanelEx16";
			this.PanelEx16.Size = new System.Drawing.Size(729, 5);
			this.PanelEx16.Style.Alignment = System.Drawing.StringAlignment.Center;
			this.PanelEx16.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx16.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx16.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx16.Style.GradientAngle = 90;
			this.PanelEx16.TabIndex = 27;
			// 
			// PanelEx10
			// 
			this.PanelEx10.CanvasColor = System.Drawing.SystemColors.Control;
			this.PanelEx10.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx10.Controls.Add(this.btnInstallActionset);
			this.PanelEx10.Controls.Add(this.btnClose);
			this.PanelEx10.DisabledBackColor = System.Drawing.Color.Empty;
			this.PanelEx10.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.PanelEx10.Location = new System.Drawing.Point(0, 592);
			this.PanelEx10.Name = "PanelEx10";
			this.PanelEx10.Size = new System.Drawing.Size(748, 33);
			this.PanelEx10.Style.Alignment = System.Drawing.StringAlignment.Center;
			this.PanelEx10.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx10.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
			this.PanelEx10.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx10.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx10.Style.GradientAngle = 90;
			this.PanelEx10.TabIndex = 38;
			// 
			// btnInstallActionset
			// 
			this.btnInstallActionset.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btnInstallActionset.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnInstallActionset.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.btnInstallActionset.Dock = System.Windows.Forms.DockStyle.Right;
			this.btnInstallActionset.Enabled = false;
			this.btnInstallActionset.Location = new System.Drawing.Point(598, 0);
			this.btnInstallActionset.Margin = new System.Windows.Forms.Padding(2);
			this.btnInstallActionset.Name = "btnInstallActionset";
			this.btnInstallActionset.Size = new System.Drawing.Size(75, 33);
			this.btnInstallActionset.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnInstallActionset.TabIndex = 0;
			this.btnInstallActionset.Text = "%Installieren";
			this.btnInstallActionset.Click += new System.EventHandler(this.btnInstallActionset_Click);
			// 
			// btnClose
			// 
			this.btnClose.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btnClose.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnClose.Dock = System.Windows.Forms.DockStyle.Right;
			this.btnClose.Location = new System.Drawing.Point(673, 0);
			this.btnClose.Margin = new System.Windows.Forms.Padding(2);
			this.btnClose.Name = "btnClose";
			this.btnClose.Size = new System.Drawing.Size(75, 33);
			this.btnClose.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnClose.TabIndex = 1;
			this.btnClose.Text = "%Abbrechen";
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
			this.lblItem.Size = new System.Drawing.Size(748, 36);
			this.lblItem.TabIndex = 20;
			this.lblItem.Text = "%Buchungsdatenset erstellen";
			// 
			// PanelEx8
			// 
			this.PanelEx8.CanvasColor = System.Drawing.SystemColors.Control;
			this.PanelEx8.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx8.Controls.Add(this.GroupPanel1);
			this.PanelEx8.DisabledBackColor = System.Drawing.Color.Empty;
			this.PanelEx8.Dock = System.Windows.Forms.DockStyle.Top;
			this.PanelEx8.Location = new System.Drawing.Point(0, 36);
			this.PanelEx8.Name = "PanelEx8";
			this.PanelEx8.Padding = new System.Windows.Forms.Padding(4);
			this.PanelEx8.Size = new System.Drawing.Size(748, 149);
			this.PanelEx8.Style.Alignment = System.Drawing.StringAlignment.Center;
			this.PanelEx8.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx8.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx8.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx8.Style.GradientAngle = 90;
			this.PanelEx8.TabIndex = 42;
			// 
			// PanelEx9
			// 
			this.PanelEx9.CanvasColor = System.Drawing.SystemColors.Control;
			this.PanelEx9.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx9.Controls.Add(this.GroupPanel2);
			this.PanelEx9.DisabledBackColor = System.Drawing.Color.Empty;
			this.PanelEx9.Dock = System.Windows.Forms.DockStyle.Fill;
			this.PanelEx9.Location = new System.Drawing.Point(0, 185);
			this.PanelEx9.Name = "PanelEx9";
			this.PanelEx9.Padding = new System.Windows.Forms.Padding(4);
			this.PanelEx9.Size = new System.Drawing.Size(748, 319);
			this.PanelEx9.Style.Alignment = System.Drawing.StringAlignment.Center;
			this.PanelEx9.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx9.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx9.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx9.Style.GradientAngle = 90;
			this.PanelEx9.TabIndex = 46;
			// 
			// PanelEx15
			// 
			this.PanelEx15.CanvasColor = System.Drawing.SystemColors.Control;
			this.PanelEx15.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx15.Controls.Add(this.GroupPanel3);
			this.PanelEx15.DisabledBackColor = System.Drawing.Color.Empty;
			this.PanelEx15.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.PanelEx15.Location = new System.Drawing.Point(0, 504);
			this.PanelEx15.Name = "PanelEx15";
			this.PanelEx15.Padding = new System.Windows.Forms.Padding(4);
			this.PanelEx15.Size = new System.Drawing.Size(748, 88);
			this.PanelEx15.Style.Alignment = System.Drawing.StringAlignment.Center;
			this.PanelEx15.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx15.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx15.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx15.Style.GradientAngle = 90;
			this.PanelEx15.TabIndex = 50;
			// 
			// frmImportDataDialog
			// 
			this.AcceptButton = this.btnInstallActionset;
			this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.CancelButton = this.btnClose;
			this.ClientSize = new System.Drawing.Size(748, 625);
			this.Controls.Add(this.PanelEx9);
			this.Controls.Add(this.PanelEx15);
			this.Controls.Add(this.PanelEx8);
			this.Controls.Add(this.lblItem);
			this.Controls.Add(this.PanelEx10);
			this.DoubleBuffered = true;
			this.MinimizeBox = false;
			this.MinimumSize = new System.Drawing.Size(760, 660);
			this.Name = "frmImportDataDialog";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "frmImportDataset";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmImportDataDialog_FormClosing);
			this.GroupPanel1.ResumeLayout(false);
			this.PanelEx6.ResumeLayout(false);
			this.PanelEx5.ResumeLayout(false);
			this.PanelEx4.ResumeLayout(false);
			this.GroupPanel2.ResumeLayout(false);
			this.pnlTree.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.SuperTabCtrl)).EndInit();
			this.SuperTabCtrl.ResumeLayout(false);
			this.SuperTabControlPanel1.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.AdvKP)).EndInit();
			this.SuperTabControlPanel2.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.advPositions)).EndInit();
			this.PanelEx3.ResumeLayout(false);
			this.GroupPanel3.ResumeLayout(false);
			this.PanelEx12.ResumeLayout(false);
			this.PanelEx14.ResumeLayout(false);
			this.PanelEx13.ResumeLayout(false);
			this.PanelEx11.ResumeLayout(false);
			this.PanelEx1.ResumeLayout(false);
			this.PanelEx10.ResumeLayout(false);
			this.PanelEx8.ResumeLayout(false);
			this.PanelEx9.ResumeLayout(false);
			this.PanelEx15.ResumeLayout(false);
			this.ResumeLayout(false);

		}
	}
}
