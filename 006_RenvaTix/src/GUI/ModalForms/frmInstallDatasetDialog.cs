/*
 * A modal dialog that turns data from a stopped or completed assessment into a named dataset of
 * one chosen kind: values, repetition answers, notes, adaption nodes, external references,
 * permissions, adaption flags or prediction efforts. ShowInstallDialog stores the engine, the main
 * form and the parent dataset record, then fills the assessment combo from the main form's
 * assessment grid before showing the form. Choosing an assessment sets moAR, and FillListViewStart
 * locks the assessment, builds a temporary working copy, lists its dataset points, then deletes
 * the copy and releases the lock. The kind buttons act as one exclusive group, and the last choice
 * is kept in mbtnClicked so it can be replayed after the list is rebuilt. Install hands off to one
 * Install* method per kind; each one looks for an existing dataset of the same name, asks before
 * replacing it, makes a fresh working copy, installs, deletes the copy and reloads the main form's
 * datasets.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using AuditData;
using System.Drawing;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.SuperGrid;
using AMEngine.Helper;

namespace RenvaTix.GUI.ModalForms
{
	/// <summary>
	/// The form only works after ShowInstallDialog has assigned the engine, main form and parent
	/// record, because SetupControl and every handler read those fields.
	/// </summary>
	public class frmInstallDatasetDialog : Form
	{
		/// <summary>
		/// Container disposed in Dispose; only disposed when it is not null.
		/// </summary>
		private System.ComponentModel.IContainer components;
		internal DevComponents.DotNetBar.PanelEx PanelEx1;
		internal DevComponents.DotNetBar.ButtonX btnInstall;
		internal DevComponents.DotNetBar.ButtonX btnClose;
		/// <summary>
		/// One row per merge point of the working copy. Each row's Tag holds its
		/// ValuesSeriesMergePoint, and SubItems[5] holds the AssignedCounter shown under the values
		/// column, which btnInstall_Click reads to detect an empty dataset.
		/// </summary>
		internal DevComponents.DotNetBar.Controls.ListViewEx lvDatasetPoints;
		internal System.Windows.Forms.ColumnHeader ColumnHeader1;
		internal System.Windows.Forms.ColumnHeader ColumnHeader2;
		internal System.Windows.Forms.ColumnHeader ColumnHeader3;
		internal System.Windows.Forms.ColumnHeader ColumnHeader4;
		internal System.Windows.Forms.ColumnHeader ColumnHeader5;
		internal System.Windows.Forms.ColumnHeader ColumnHeader6;
		internal DevComponents.DotNetBar.LabelX lblItem;
		/// <summary>
		/// Source group: the assessment combo at the top and, below it, the kind buttons and the
		/// dataset point list.
		/// </summary>
		internal DevComponents.DotNetBar.Controls.GroupPanel gpSource;
		/// <summary>
		/// Target group: the name and description that the new dataset is installed under.
		/// </summary>
		internal DevComponents.DotNetBar.Controls.GroupPanel gpTarget;
		internal DevComponents.DotNetBar.PanelEx PanelEx3;
		internal DevComponents.DotNetBar.LabelX lblDSDescription;
		/// <summary>
		/// Filled by ctAssessments_SelectionChanged from the template name, identity and version.
		/// The user can edit it, and the text is passed to the engine unchanged.
		/// </summary>
		internal DevComponents.DotNetBar.Controls.TextBoxX txtDSDescription;
		internal DevComponents.DotNetBar.PanelEx PanelEx2;
		/// <summary>
		/// Every kind handler overwrites this name; for the values kind
		/// lvDatasetPoints_SelectedIndexChanged also rewrites it. An empty name keeps Install
		/// disabled.
		/// </summary>
		internal DevComponents.DotNetBar.Controls.TextBoxX txtDSName;
		internal DevComponents.DotNetBar.LabelX lblDSName;
		internal DevComponents.DotNetBar.ButtonX btnValues;
		internal DevComponents.DotNetBar.ButtonX btnNotes;
		internal DevComponents.DotNetBar.PanelEx PanelEx5;
		internal DevComponents.DotNetBar.ButtonX btnPermissions;
		internal DevComponents.DotNetBar.ButtonX btnReferences;
		internal DevComponents.DotNetBar.ButtonX btnAdaptionNodes;
		/// <summary>
		/// Nodes are filled by FillctAssessments; each node's Tag is the AssessmentsRecord that
		/// handlers cast back when they build names and read IDs.
		/// </summary>
		internal DevComponents.DotNetBar.Controls.ComboTree ctAssessments;
		internal DevComponents.DotNetBar.PanelEx PanelEx4;
		internal DevComponents.DotNetBar.LabelX lblAssessment;
		internal DevComponents.DotNetBar.PanelEx PanelEx6;
		internal DevComponents.DotNetBar.LabelX lblDSpoint;
		internal DevComponents.DotNetBar.LabelX lblDSType;
		internal DevComponents.DotNetBar.ButtonX btnAdaptionFlags;
		internal DevComponents.DotNetBar.ButtonX btnRepetitionAnswers;
		internal DevComponents.DotNetBar.PanelEx PanelEx7;
		internal DevComponents.DotNetBar.PanelEx PanelEx8;
		internal DevComponents.DotNetBar.ButtonX btnPredictionEfforts;
		internal System.Windows.Forms.ColumnHeader ColumnHeader7;

		/// <summary>
		/// The base disposal sits in finally so that it still runs if disposing the component
		/// container throws.
		/// </summary>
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
		
		
		/// <summary>
		/// Builds the control tree. The form adds PanelEx7, PanelEx8, PanelEx1 and lblItem in that
		/// order, and WinForms docks the last-added control first, so the header label takes the
		/// top, the button bar the bottom, the target group sits above the bar and the source group
		/// fills the rest. Every kind button and Install start disabled. Texts beginning with "%"
		/// are placeholders that SetupControl replaces with localized labels.
		/// </summary>
		private void InitializeComponent()
		{
			this.PanelEx1 = new DevComponents.DotNetBar.PanelEx();
			this.btnInstall = new DevComponents.DotNetBar.ButtonX();
			this.btnClose = new DevComponents.DotNetBar.ButtonX();
			this.lvDatasetPoints = new DevComponents.DotNetBar.Controls.ListViewEx();
			this.ColumnHeader1 = new System.Windows.Forms.ColumnHeader();
			this.ColumnHeader4 = new System.Windows.Forms.ColumnHeader();
			this.ColumnHeader6 = new System.Windows.Forms.ColumnHeader();
			this.ColumnHeader2 = new System.Windows.Forms.ColumnHeader();
			this.ColumnHeader3 = new System.Windows.Forms.ColumnHeader();
			this.ColumnHeader5 = new System.Windows.Forms.ColumnHeader();
			this.ColumnHeader7 = new System.Windows.Forms.ColumnHeader();
			this.lblItem = new DevComponents.DotNetBar.LabelX();
			this.gpSource = new DevComponents.DotNetBar.Controls.GroupPanel();
			this.PanelEx6 = new DevComponents.DotNetBar.PanelEx();
			this.lblDSpoint = new DevComponents.DotNetBar.LabelX();
			this.PanelEx5 = new DevComponents.DotNetBar.PanelEx();
			this.btnPredictionEfforts = new DevComponents.DotNetBar.ButtonX();
			this.btnRepetitionAnswers = new DevComponents.DotNetBar.ButtonX();
			this.btnAdaptionFlags = new DevComponents.DotNetBar.ButtonX();
			this.lblDSType = new DevComponents.DotNetBar.LabelX();
			this.btnPermissions = new DevComponents.DotNetBar.ButtonX();
			this.btnReferences = new DevComponents.DotNetBar.ButtonX();
			this.btnAdaptionNodes = new DevComponents.DotNetBar.ButtonX();
			this.btnValues = new DevComponents.DotNetBar.ButtonX();
			this.btnNotes = new DevComponents.DotNetBar.ButtonX();
			this.PanelEx4 = new DevComponents.DotNetBar.PanelEx();
			this.ctAssessments = new DevComponents.DotNetBar.Controls.ComboTree();
			this.lblAssessment = new DevComponents.DotNetBar.LabelX();
			this.gpTarget = new DevComponents.DotNetBar.Controls.GroupPanel();
			this.PanelEx3 = new DevComponents.DotNetBar.PanelEx();
			this.txtDSDescription = new DevComponents.DotNetBar.Controls.TextBoxX();
			this.lblDSDescription = new DevComponents.DotNetBar.LabelX();
			this.PanelEx2 = new DevComponents.DotNetBar.PanelEx();
			this.txtDSName = new DevComponents.DotNetBar.Controls.TextBoxX();
			this.lblDSName = new DevComponents.DotNetBar.LabelX();
			this.PanelEx7 = new DevComponents.DotNetBar.PanelEx();
			this.PanelEx8 = new DevComponents.DotNetBar.PanelEx();
			this.PanelEx1.SuspendLayout();
			this.gpSource.SuspendLayout();
			this.PanelEx6.SuspendLayout();
			this.PanelEx5.SuspendLayout();
			this.PanelEx4.SuspendLayout();
			this.gpTarget.SuspendLayout();
			this.PanelEx3.SuspendLayout();
			this.PanelEx2.SuspendLayout();
			this.PanelEx7.SuspendLayout();
			this.PanelEx8.SuspendLayout();
			this.SuspendLayout();

			this.PanelEx1.CanvasColor = SystemColors.Control;
			this.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx1.Controls.Add(this.btnInstall);
			this.PanelEx1.Controls.Add(this.btnClose);
			this.PanelEx1.DisabledBackColor = Color.Empty;
			this.PanelEx1.Dock = DockStyle.Bottom;
			this.PanelEx1.Location = new Point(0, 529);
			this.PanelEx1.Margin = new System.Windows.Forms.Padding(2);
			this.PanelEx1.Name = "PanelEx1";
			this.PanelEx1.Size = new Size(859, 33);
			this.PanelEx1.Style.Alignment = StringAlignment.Center;
			this.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
			this.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx1.Style.GradientAngle = 90;
			this.PanelEx1.TabIndex = 8;

			this.btnInstall.AccessibleRole = AccessibleRole.PushButton;
			this.btnInstall.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnInstall.Dock = DockStyle.Right;
			this.btnInstall.Enabled = false;
			this.btnInstall.Location = new Point(709, 0);
			this.btnInstall.Margin = new System.Windows.Forms.Padding(2);
			this.btnInstall.Name = "btnInstall";
			this.btnInstall.Size = new Size(75, 33);
			this.btnInstall.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnInstall.TabIndex = 0;
			this.btnInstall.Text = "%Installieren";
			this.btnInstall.Click += this.btnInstall_Click;

			this.btnClose.AccessibleRole = AccessibleRole.PushButton;
			this.btnClose.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnClose.DialogResult = DialogResult.Cancel;
			this.btnClose.Dock = DockStyle.Right;
			this.btnClose.Location = new Point(784, 0);
			this.btnClose.Margin = new System.Windows.Forms.Padding(2);
			this.btnClose.Name = "btnClose";
			this.btnClose.Size = new Size(75, 33);
			this.btnClose.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnClose.TabIndex = 1;
			this.btnClose.Text = "%Close";

			this.lvDatasetPoints.BackColor = Color.White;
			this.lvDatasetPoints.Border.BorderBottomWidth = 1;
			this.lvDatasetPoints.Border.Class = "ListViewBorder";
			this.lvDatasetPoints.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.lvDatasetPoints.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] { this.ColumnHeader1, this.ColumnHeader4, this.ColumnHeader6, this.ColumnHeader2, this.ColumnHeader3, this.ColumnHeader5, this.ColumnHeader7 });
			this.lvDatasetPoints.DisabledBackColor = Color.Empty;
			this.lvDatasetPoints.Dock = DockStyle.Fill;
			this.lvDatasetPoints.ForeColor = Color.Black;
			this.lvDatasetPoints.FullRowSelect = true;
			this.lvDatasetPoints.GridLines = true;
			this.lvDatasetPoints.HideSelection = false;
			this.lvDatasetPoints.Location = new Point(87, 143);
			this.lvDatasetPoints.MultiSelect = false;
			this.lvDatasetPoints.Name = "lvDatasetPoints";
			this.lvDatasetPoints.Size = new Size(754, 168);
			this.lvDatasetPoints.TabIndex = 9;
			this.lvDatasetPoints.UseCompatibleStateImageBehavior = false;
			this.lvDatasetPoints.View = View.Details;
			this.lvDatasetPoints.SelectedIndexChanged += this.lvDatasetPoints_SelectedIndexChanged;

			this.ColumnHeader1.Text = "Datenset";
			this.ColumnHeader1.Width = 109;

			this.ColumnHeader4.Text = "Datengruppe";
			this.ColumnHeader4.Width = 186;

			this.ColumnHeader6.Text = "Beschreibung";
			this.ColumnHeader6.Width = 207;

			this.ColumnHeader2.Text = "Unterklassen";

			this.ColumnHeader3.Text = "Variablen";

			this.ColumnHeader5.Text = "Werte";
			this.ColumnHeader5.Width = 52;

			this.ColumnHeader7.Text = "Zur Wiederholung vorgemerkt";

			this.lblItem.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.lblItem.Dock = DockStyle.Top;
			this.lblItem.Font = new Font("Microsoft Sans Serif", 11.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
			this.lblItem.Image = Properties.Resources.Application24;
			this.lblItem.ImageTextSpacing = 5;
			this.lblItem.Location = new Point(0, 0);
			this.lblItem.Margin = new System.Windows.Forms.Padding(2);
			this.lblItem.Name = "lblItem";
			this.lblItem.Size = new Size(859, 36);
			this.lblItem.TabIndex = 19;
			this.lblItem.Text = "%Export";

			this.gpSource.BackColor = Color.FromArgb(255, 255, 255);
			this.gpSource.CanvasColor = SystemColors.Control;
			this.gpSource.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
			this.gpSource.Controls.Add(this.PanelEx6);
			this.gpSource.Controls.Add(this.PanelEx4);
			this.gpSource.DisabledBackColor = Color.Empty;
			this.gpSource.Dock = DockStyle.Fill;
			this.gpSource.Location = new Point(4, 4);
			this.gpSource.Name = "gpSource";
			this.gpSource.Size = new Size(851, 365);
			this.gpSource.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
			this.gpSource.Style.BackColorGradientAngle = 90;
			this.gpSource.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.gpSource.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.gpSource.Style.BorderBottomWidth = 1;
			this.gpSource.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.gpSource.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.gpSource.Style.BorderLeftWidth = 1;
			this.gpSource.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.gpSource.Style.BorderRightWidth = 1;
			this.gpSource.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.gpSource.Style.BorderTopWidth = 1;
			this.gpSource.Style.CornerDiameter = 4;
			this.gpSource.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded;
			this.gpSource.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center;
			this.gpSource.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.gpSource.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near;
			this.gpSource.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.gpSource.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.gpSource.TabIndex = 27;
			this.gpSource.Text = "%Quelle";

			this.PanelEx6.CanvasColor = SystemColors.Control;
			this.PanelEx6.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx6.Controls.Add(this.lvDatasetPoints);
			this.PanelEx6.Controls.Add(this.lblDSpoint);
			this.PanelEx6.Controls.Add(this.PanelEx5);
			this.PanelEx6.DisabledBackColor = Color.Empty;
			this.PanelEx6.Dock = DockStyle.Fill;
			this.PanelEx6.Location = new Point(0, 29);
			this.PanelEx6.Margin = new System.Windows.Forms.Padding(2);
			this.PanelEx6.Name = "PanelEx6";
			this.PanelEx6.Padding = new System.Windows.Forms.Padding(4);
			this.PanelEx6.Size = new Size(845, 315);
			this.PanelEx6.Style.Alignment = StringAlignment.Center;
			this.PanelEx6.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx6.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx6.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx6.Style.GradientAngle = 90;
			this.PanelEx6.TabIndex = 26;
			this.PanelEx6.Text = "PanelEx6";

			this.lblDSpoint.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.lblDSpoint.Dock = DockStyle.Left;
			this.lblDSpoint.ImagePosition = DevComponents.DotNetBar.eImagePosition.Bottom;
			this.lblDSpoint.Location = new Point(4, 143);
			this.lblDSpoint.Name = "lblDSpoint";
			this.lblDSpoint.PaddingBottom = 9;
			this.lblDSpoint.Size = new Size(83, 168);
			this.lblDSpoint.TabIndex = 10;
			this.lblDSpoint.Text = "%Datensetpunkte:";
			this.lblDSpoint.TextLineAlignment = StringAlignment.Near;

			this.PanelEx5.CanvasColor = SystemColors.Control;
			this.PanelEx5.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx5.Controls.Add(this.btnPredictionEfforts);
			this.PanelEx5.Controls.Add(this.btnRepetitionAnswers);
			this.PanelEx5.Controls.Add(this.btnAdaptionFlags);
			this.PanelEx5.Controls.Add(this.lblDSType);
			this.PanelEx5.Controls.Add(this.btnPermissions);
			this.PanelEx5.Controls.Add(this.btnReferences);
			this.PanelEx5.Controls.Add(this.btnAdaptionNodes);
			this.PanelEx5.Controls.Add(this.btnValues);
			this.PanelEx5.Controls.Add(this.btnNotes);
			this.PanelEx5.DisabledBackColor = Color.Empty;
			this.PanelEx5.Dock = DockStyle.Top;
			this.PanelEx5.Location = new Point(4, 4);
			this.PanelEx5.Margin = new System.Windows.Forms.Padding(0);
			this.PanelEx5.Name = "PanelEx5";
			this.PanelEx5.Size = new Size(837, 139);
			this.PanelEx5.Style.Alignment = StringAlignment.Center;
			this.PanelEx5.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx5.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx5.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx5.Style.GradientAngle = 90;
			this.PanelEx5.TabIndex = 34;

			this.btnPredictionEfforts.AccessibleRole = AccessibleRole.PushButton;
			this.btnPredictionEfforts.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnPredictionEfforts.Enabled = false;
			this.btnPredictionEfforts.Image = Properties.Resources.Application32;
			this.btnPredictionEfforts.Location = new Point(385, 70);
			this.btnPredictionEfforts.Name = "btnPredictionEfforts";
			this.btnPredictionEfforts.Size = new Size(140, 49);
			this.btnPredictionEfforts.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnPredictionEfforts.TabIndex = 41;
			this.btnPredictionEfforts.Text = "%Aufwände";
			this.btnPredictionEfforts.Click += this.btnPredictionEfforts_Click;

			this.btnRepetitionAnswers.AccessibleRole = AccessibleRole.PushButton;
			this.btnRepetitionAnswers.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnRepetitionAnswers.Enabled = false;
			this.btnRepetitionAnswers.Image = Properties.Resources.Application32;
			this.btnRepetitionAnswers.Location = new Point(234, 10);
			this.btnRepetitionAnswers.Name = "btnRepetitionAnswers";
			this.btnRepetitionAnswers.Size = new Size(140, 49);
			this.btnRepetitionAnswers.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnRepetitionAnswers.TabIndex = 40;
			this.btnRepetitionAnswers.Text = "%vorgemerkte Antworten";
			this.btnRepetitionAnswers.Click += this.btnRepetionAnswers_Click;

			this.btnAdaptionFlags.AccessibleRole = AccessibleRole.PushButton;
			this.btnAdaptionFlags.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnAdaptionFlags.Enabled = false;
			this.btnAdaptionFlags.Image = Properties.Resources.Application32;
			this.btnAdaptionFlags.Location = new Point(234, 70);
			this.btnAdaptionFlags.Name = "btnAdaptionFlags";
			this.btnAdaptionFlags.Size = new Size(140, 49);
			this.btnAdaptionFlags.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnAdaptionFlags.TabIndex = 38;
			this.btnAdaptionFlags.Text = "%Ausblendungen";
			this.btnAdaptionFlags.Click += this.btnAdaptionFlags_Click;

			this.lblDSType.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.lblDSType.Dock = DockStyle.Left;
			this.lblDSType.Location = new Point(0, 0);
			this.lblDSType.Name = "lblDSType";
			this.lblDSType.PaddingTop = 12;
			this.lblDSType.Size = new Size(81, 139);
			this.lblDSType.TabIndex = 37;
			this.lblDSType.Text = "%Datensettyp:";
			this.lblDSType.TextLineAlignment = StringAlignment.Near;

			this.btnPermissions.AccessibleRole = AccessibleRole.PushButton;
			this.btnPermissions.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnPermissions.Enabled = false;
			this.btnPermissions.Image = Properties.Resources.Application32;
			this.btnPermissions.Location = new Point(83, 70);
			this.btnPermissions.Name = "btnPermissions";
			this.btnPermissions.Size = new Size(140, 49);
			this.btnPermissions.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnPermissions.TabIndex = 36;
			this.btnPermissions.Text = "%Berechtigungen";
			this.btnPermissions.Click += this.btnPermissions_Click;

			this.btnReferences.AccessibleRole = AccessibleRole.PushButton;
			this.btnReferences.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnReferences.Enabled = false;
			this.btnReferences.Image = Properties.Resources.Application32;
			this.btnReferences.Location = new Point(688, 10);
			this.btnReferences.Name = "btnReferences";
			this.btnReferences.Size = new Size(140, 49);
			this.btnReferences.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnReferences.TabIndex = 35;
			this.btnReferences.Text = "%Referenzen";
			this.btnReferences.Click += this.btnReferences_Click;

			this.btnAdaptionNodes.AccessibleRole = AccessibleRole.PushButton;
			this.btnAdaptionNodes.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnAdaptionNodes.Enabled = false;
			this.btnAdaptionNodes.Image = Properties.Resources.Application32;
			this.btnAdaptionNodes.Location = new Point(537, 10);
			this.btnAdaptionNodes.Name = "btnAdaptionNodes";
			this.btnAdaptionNodes.Size = new Size(140, 49);
			this.btnAdaptionNodes.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnAdaptionNodes.TabIndex = 34;
			this.btnAdaptionNodes.Text = "%Abschnitte";
			this.btnAdaptionNodes.Click += this.btnAdaptionNodes_Click;

			this.btnValues.AccessibleRole = AccessibleRole.PushButton;
			this.btnValues.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnValues.Enabled = false;
			this.btnValues.Image = Properties.Resources.Application32;
			this.btnValues.Location = new Point(83, 10);
			this.btnValues.Name = "btnValues";
			this.btnValues.Size = new Size(140, 49);
			this.btnValues.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnValues.TabIndex = 32;
			this.btnValues.Text = "%Werte";
			this.btnValues.Click += this.btnValues_Click;

			this.btnNotes.AccessibleRole = AccessibleRole.PushButton;
			this.btnNotes.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnNotes.Enabled = false;
			this.btnNotes.Image = Properties.Resources.Application32;
			this.btnNotes.Location = new Point(385, 10);
			this.btnNotes.Name = "btnNotes";
			this.btnNotes.Size = new Size(140, 49);
			this.btnNotes.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnNotes.TabIndex = 33;
			this.btnNotes.Text = "%Notizen";
			this.btnNotes.Click += this.btnNotes_Click;

			this.PanelEx4.CanvasColor = SystemColors.Control;
			this.PanelEx4.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx4.Controls.Add(this.ctAssessments);
			this.PanelEx4.Controls.Add(this.lblAssessment);
			this.PanelEx4.DisabledBackColor = Color.Empty;
			this.PanelEx4.Dock = DockStyle.Top;
			this.PanelEx4.Location = new Point(0, 0);
			this.PanelEx4.Margin = new System.Windows.Forms.Padding(2);
			this.PanelEx4.Name = "PanelEx4";
			this.PanelEx4.Padding = new System.Windows.Forms.Padding(4);
			this.PanelEx4.Size = new Size(845, 29);
			this.PanelEx4.Style.Alignment = StringAlignment.Center;
			this.PanelEx4.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx4.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx4.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx4.Style.GradientAngle = 90;
			this.PanelEx4.TabIndex = 22;
			this.PanelEx4.Text = "PanelEx4";

			this.ctAssessments.BackColor = SystemColors.Window;
			this.ctAssessments.BackgroundStyle.Class = "TextBoxBorder";
			this.ctAssessments.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.ctAssessments.ButtonDropDown.Visible = true;
			this.ctAssessments.Dock = DockStyle.Fill;
			this.ctAssessments.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
			this.ctAssessments.Location = new Point(87, 4);
			this.ctAssessments.Name = "ctAssessments";
			this.ctAssessments.Size = new Size(754, 21);
			this.ctAssessments.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.ctAssessments.TabIndex = 21;
			this.ctAssessments.SelectedIndexChanged += this.ctAssessments_SelectionChanged;

			this.lblAssessment.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.lblAssessment.Dock = DockStyle.Left;
			this.lblAssessment.Image = Properties.Resources.Application16;
			this.lblAssessment.Location = new Point(4, 4);
			this.lblAssessment.Name = "lblAssessment";
			this.lblAssessment.Size = new Size(83, 21);
			this.lblAssessment.TabIndex = 22;
			this.lblAssessment.Text = "%Prüfung:";

			this.gpTarget.BackColor = Color.FromArgb(255, 255, 255);
			this.gpTarget.CanvasColor = SystemColors.Control;
			this.gpTarget.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
			this.gpTarget.Controls.Add(this.PanelEx3);
			this.gpTarget.Controls.Add(this.PanelEx2);
			this.gpTarget.DisabledBackColor = Color.Empty;
			this.gpTarget.Dock = DockStyle.Bottom;
			this.gpTarget.Location = new Point(4, 6);
			this.gpTarget.Name = "gpTarget";
			this.gpTarget.Size = new Size(851, 114);
			this.gpTarget.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
			this.gpTarget.Style.BackColorGradientAngle = 90;
			this.gpTarget.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.gpTarget.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.gpTarget.Style.BorderBottomWidth = 1;
			this.gpTarget.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.gpTarget.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.gpTarget.Style.BorderLeftWidth = 1;
			this.gpTarget.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.gpTarget.Style.BorderRightWidth = 1;
			this.gpTarget.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid;
			this.gpTarget.Style.BorderTopWidth = 1;
			this.gpTarget.Style.CornerDiameter = 4;
			this.gpTarget.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded;
			this.gpTarget.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center;
			this.gpTarget.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.gpTarget.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near;
			this.gpTarget.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.gpTarget.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.gpTarget.TabIndex = 28;
			this.gpTarget.Text = "%Datenset";

			this.PanelEx3.CanvasColor = SystemColors.Control;
			this.PanelEx3.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx3.Controls.Add(this.txtDSDescription);
			this.PanelEx3.Controls.Add(this.lblDSDescription);
			this.PanelEx3.DisabledBackColor = Color.Empty;
			this.PanelEx3.Dock = DockStyle.Bottom;
			this.PanelEx3.Location = new Point(0, 28);
			this.PanelEx3.Name = "PanelEx3";
			this.PanelEx3.Padding = new System.Windows.Forms.Padding(4);
			this.PanelEx3.Size = new Size(845, 65);
			this.PanelEx3.Style.Alignment = StringAlignment.Center;
			this.PanelEx3.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx3.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx3.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx3.Style.GradientAngle = 90;
			this.PanelEx3.TabIndex = 30;

			this.txtDSDescription.BackColor = Color.White;
			this.txtDSDescription.Border.Class = "TextBoxBorder";
			this.txtDSDescription.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.txtDSDescription.DisabledBackColor = Color.White;
			this.txtDSDescription.Dock = DockStyle.Fill;
			this.txtDSDescription.ForeColor = Color.Black;
			this.txtDSDescription.Location = new Point(87, 4);
			this.txtDSDescription.Multiline = true;
			this.txtDSDescription.Name = "txtDSDescription";
			this.txtDSDescription.PreventEnterBeep = true;
			this.txtDSDescription.Size = new Size(754, 57);
			this.txtDSDescription.TabIndex = 3;

			this.lblDSDescription.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.lblDSDescription.Dock = DockStyle.Left;
			this.lblDSDescription.ImagePosition = DevComponents.DotNetBar.eImagePosition.Bottom;
			this.lblDSDescription.Location = new Point(4, 4);
			this.lblDSDescription.Name = "lblDSDescription";
			this.lblDSDescription.PaddingBottom = 9;
			this.lblDSDescription.Size = new Size(83, 57);
			this.lblDSDescription.TabIndex = 4;
			this.lblDSDescription.Text = "%Beschreibung";
			this.lblDSDescription.TextLineAlignment = StringAlignment.Near;

			this.PanelEx2.CanvasColor = SystemColors.Control;
			this.PanelEx2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx2.Controls.Add(this.txtDSName);
			this.PanelEx2.Controls.Add(this.lblDSName);
			this.PanelEx2.DisabledBackColor = Color.Empty;
			this.PanelEx2.Dock = DockStyle.Top;
			this.PanelEx2.Location = new Point(0, 0);
			this.PanelEx2.Margin = new System.Windows.Forms.Padding(2);
			this.PanelEx2.Name = "PanelEx2";
			this.PanelEx2.Padding = new System.Windows.Forms.Padding(4);
			this.PanelEx2.Size = new Size(845, 29);
			this.PanelEx2.Style.Alignment = StringAlignment.Center;
			this.PanelEx2.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx2.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx2.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx2.Style.GradientAngle = 90;
			this.PanelEx2.TabIndex = 20;

			this.txtDSName.BackColor = Color.White;
			this.txtDSName.Border.Class = "TextBoxBorder";
			this.txtDSName.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.txtDSName.DisabledBackColor = Color.White;
			this.txtDSName.Dock = DockStyle.Fill;
			this.txtDSName.ForeColor = Color.Black;
			this.txtDSName.Location = new Point(87, 4);
			this.txtDSName.Name = "txtDSName";
			this.txtDSName.PreventEnterBeep = true;
			this.txtDSName.Size = new Size(754, 20);
			this.txtDSName.TabIndex = 2;
			this.txtDSName.TextChanged += this.txtDSName_TextChanged;

			this.lblDSName.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.lblDSName.Dock = DockStyle.Left;
			this.lblDSName.Location = new Point(4, 4);
			this.lblDSName.Name = "lblDSName";
			this.lblDSName.Size = new Size(83, 21);
			this.lblDSName.TabIndex = 2;
			this.lblDSName.Text = "%Name";

			this.PanelEx7.CanvasColor = SystemColors.Control;
			this.PanelEx7.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx7.Controls.Add(this.gpSource);
			this.PanelEx7.DisabledBackColor = Color.Empty;
			this.PanelEx7.Dock = DockStyle.Fill;
			this.PanelEx7.Location = new Point(0, 36);
			this.PanelEx7.Name = "PanelEx7";
			this.PanelEx7.Padding = new System.Windows.Forms.Padding(4, 4, 4, 0);
			this.PanelEx7.Size = new Size(859, 369);
			this.PanelEx7.Style.Alignment = StringAlignment.Center;
			this.PanelEx7.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx7.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx7.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx7.Style.GradientAngle = 90;
			this.PanelEx7.TabIndex = 32;

			this.PanelEx8.CanvasColor = SystemColors.Control;
			this.PanelEx8.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.PanelEx8.Controls.Add(this.gpTarget);
			this.PanelEx8.DisabledBackColor = Color.Empty;
			this.PanelEx8.Dock = DockStyle.Bottom;
			this.PanelEx8.Location = new Point(0, 405);
			this.PanelEx8.Name = "PanelEx8";
			this.PanelEx8.Padding = new System.Windows.Forms.Padding(4);
			this.PanelEx8.Size = new Size(859, 124);
			this.PanelEx8.Style.Alignment = StringAlignment.Center;
			this.PanelEx8.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			this.PanelEx8.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
			this.PanelEx8.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			this.PanelEx8.Style.GradientAngle = 90;
			this.PanelEx8.TabIndex = 36;

			AcceptButton = this.btnInstall;
			AutoScaleDimensions = new SizeF(96, 96);
			AutoScaleMode = AutoScaleMode.Dpi;
			CancelButton = this.btnClose;
			ClientSize = new Size(859, 562);
			Controls.Add(this.PanelEx7);
			Controls.Add(this.PanelEx8);
			Controls.Add(this.PanelEx1);
			Controls.Add(this.lblItem);
			DoubleBuffered = true;
			MinimumSize = new Size(875, 601);
			Name = "frmInstallDatasetDialog";
			StartPosition = FormStartPosition.CenterParent;
			Text = "frmCreateActionset";
			FormClosing += this.frmCreateValueActionsetDialog_FormClosing;
			Shown += this.frmCreateActionsetDialog_Shown;
			PanelEx1.ResumeLayout(false);
			gpSource.ResumeLayout(false);
			PanelEx6.ResumeLayout(false);
			PanelEx5.ResumeLayout(false);
			PanelEx4.ResumeLayout(false);
			gpTarget.ResumeLayout(false);
			PanelEx3.ResumeLayout(false);
			PanelEx2.ResumeLayout(false);
			PanelEx7.ResumeLayout(false);
			PanelEx8.ResumeLayout(false);
			ResumeLayout(false);
		}
		/// <summary>
		/// Path of the current assessment working copy. FillListViewStart and every Install* method
		/// overwrite it, and each of them passes it to DeleteTempFile once it is no longer needed.
		/// </summary>
		private string msWorkingCopyFileName = "";
		private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
		
		/// <summary>
		/// Codes for the dataset kind last chosen, stored as int in mbtnClicked. The numbers only
		/// need to be distinct and do not follow button order. mbtnClicked also uses -1 (nothing
		/// chosen yet) and -2 (empty point list).
		/// </summary>
		private enum BtnClicked
		{
			btnVaues = 0,
			btnRepititionAnswers = 1,
			btnNotes = 2,
			btnPermissions = 7,
			btnReferences = 3,
			btnAdaptionNodes = 4,
			btnAdaptionFlags = 5,
			btnPredictionEfforts = 6
		}
		

		private AMEngine.Engine moAMEngine;
		private frmMain moFrmMain;
		/// <summary>
		/// Assessment currently selected in ctAssessments, set in ctAssessments_SelectionChanged.
		/// It supplies the ID for every lock, working copy and install call, and it is null until
		/// the first selection, which is why the kind handlers test it before building a name.
		/// </summary>
		private auditDAO.Records.AssessmentsRecord moAR;
		/// <summary>
		/// Folder-like parent under which datasets are looked up and installed. When the caller
		/// passes null, ShowInstallDialog substitutes a record with Guid.Empty as ID and the root
		/// label as name.
		/// </summary>
		private auditDAO.Records.DatasetsRecord moParentDSR;
		
		/// <summary>
		/// Last chosen kind as an int. ctAssessments_SelectionChanged reads it to re-apply the kind
		/// after the list is rebuilt, and InstallValueSet reads it to tell repetition answers from
		/// plain values.
		/// </summary>
		private int mbtnClicked = -1;
		
		
		
		private System.Windows.Forms.Timer _moLockTimer;
		
		/// <summary>
		/// Setting the property moves the Tick handler: it is detached from the old timer and
		/// attached to the new one, so assigning null leaves no handler hooked. The Synchronized
		/// attribute makes get and set lock on the form instance.
		/// </summary>
		private System.Windows.Forms.Timer moLockTimer
		{
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			get
			{
				return _moLockTimer;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			set
			{
				if (_moLockTimer != null)
				{
					_moLockTimer.Tick -= moLockTimer_Tick;
				}
				_moLockTimer = value;
				if (_moLockTimer != null)
				{
					_moLockTimer.Tick += moLockTimer_Tick;
				}
			}
		}

       
		
		/// <summary>
		/// Only builds the controls; no timer is attached and no engine is known yet.
		/// </summary>
		public frmInstallDatasetDialog() : base()
		{
			moLockTimer = null;
			InitializeComponent();
		}
		
		/// <summary>
		/// Swaps placeholder texts and images for localized labels and engine icons. It has to run
		/// after moAMEngine is set, because every line reads from it.
		/// </summary>
		private void SetupControl()
		{
			RenviVik.Logging.TraceEnterMethods(this);

			Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");
			Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromAssessment;

			btnValues.Image = moAMEngine.AppHandler.IconHandler.GetImage("variable", PritaNex.IconHandler.ImageSizes.Size32x32);
			btnValues.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Values;
			btnNotes.Image = moAMEngine.AppHandler.IconHandler.GetImage("note_text", PritaNex.IconHandler.ImageSizes.Size32x32);
			btnNotes.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Notes;
			btnAdaptionNodes.Image = moAMEngine.AppHandler.IconHandler.GetImage("keyboard", PritaNex.IconHandler.ImageSizes.Size32x32);
			btnAdaptionNodes.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_AdaptionNodes;
			btnReferences.Image = moAMEngine.AppHandler.IconHandler.GetImage("external_reference", PritaNex.IconHandler.ImageSizes.Size32x32);
			btnReferences.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_ExternalReferences;
			btnPermissions.Image = moAMEngine.AppHandler.IconHandler.GetImage("user_group", PritaNex.IconHandler.ImageSizes.Size32x32);
			btnPermissions.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Permissions;
			btnAdaptionFlags.Image = moAMEngine.AppHandler.IconHandler.GetImage("eye-remove", PritaNex.IconHandler.ImageSizes.Size32x32);
			btnAdaptionFlags.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_AdaptionFlags;
			btnRepetitionAnswers.Image = moAMEngine.AppHandler.IconHandler.GetImage("variable-repetition", PritaNex.IconHandler.ImageSizes.Size32x32);
			btnRepetitionAnswers.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RepetitionAnswers;
            btnPredictionEfforts.Image = moAMEngine.AppHandler.IconHandler.GetImage("time-prediction", PritaNex.IconHandler.ImageSizes.Size32x32);
            btnPredictionEfforts.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_PredictionEfforts;
            
			lblAssessment.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Assessment + ":";
			lblAssessment.Image = moAMEngine.AppHandler.IconHandler.GetImage("assessment", PritaNex.IconHandler.ImageSizes.Size16x16);
			lblDSpoint.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_DatasetPoint + ":";
			lblDSType.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_DatasetType + ":";
			
			// Columns are added only while the combo has no nodes, which is the case before
			// FillctAssessments runs. Without this check a second call would add the three columns
			// again.
			if (ctAssessments.Nodes.Count == 0)
			{
				DevComponents.AdvTree.ColumnHeader col = null;
                col = new DevComponents.AdvTree.ColumnHeader(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Status);
                col.Width.AutoSize = true;
                ctAssessments.Columns.Add(col);

				col = new DevComponents.AdvTree.ColumnHeader(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Name);
                col.Width.AutoSize = true;
                ctAssessments.Columns.Add(col);

				col = new DevComponents.AdvTree.ColumnHeader(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Description);
                col.Width.AutoSize = true;
                ctAssessments.Columns.Add(col);
			}

			lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage("assessment_export_dataset", PritaNex.IconHandler.ImageSizes.Size32x32);
			lblItem.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromAssessment;

			lblDSName.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Name + ":";
			lblDSDescription.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Description + ":";
			gpSource.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Source;
			gpTarget.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Dataset;

			btnInstall.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallUC;
			btnClose.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Close;

			// The rows that FillListview creates use the image key "variable", which must exist in
			// this 16x16 list.
			lvDatasetPoints.SmallImageList = moAMEngine.AppHandler.IconHandler.get_ImageList(PritaNex.IconHandler.ImageSizes.Size16x16);

			// Install stays off until SetCreateBtnState finds an assessment, a selected row and a
			// non-empty name.
			btnInstall.Enabled = false;

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		private void ClearListView()
		{
			RenviVik.Logging.TraceEnterMethods(this);

			lvDatasetPoints.Items.Clear();

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Loads the dataset points for assessment poID and returns false if any step in the try
		/// block throws. Whether it succeeds or fails, the working copy is deleted and the
		/// assessment is unlocked at the end, so nothing stays locked while the user is only
		/// browsing. The caller sets moAR before calling; the deleted-check and the unlock both use
		/// moAR rather than poID.
		/// </summary>
		private bool FillListViewStart(System.Guid poID)
		{
			RenviVik.Logging.TraceEnterMethods(this);

			Cursor.Current = Cursors.WaitCursor;

			bool success = true;

			auditDAO.Records.AssessmentsRecord oAR = new auditDAO.Records.AssessmentsRecord();

			// If the assessment is gone from the database, the user is told and the combo entries
			// are added again from the main form grid with nothing preselected. Loading then still
			// goes ahead.
			if (IsAssessmentDeleted(ref oAR, moAR))
			{
				FillctAssessments(null);
			}

			try
			{
				// The lock is taken before the working copy is built and is held for the duration
				// configured on the main form.
				moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Assessment, poID, moFrmMain.RecordLockDuration);
				System.Windows.Forms.Timer oTimer = new System.Windows.Forms.Timer();
				oTimer.Interval = moFrmMain.RecordLockTimerInterval;
				oTimer.Start();
	
				// FillListview reads the merge points from this file, so the name must be stored
				// before FillListview is called.
				msWorkingCopyFileName = moAMEngine.CreateAssessmentWorkingCopy(poID);
				
	
				// Two-step progress display: one NextProgressStep before the list is filled and
				// one after. The 500 ms sleep keeps the final step visible before CloseProgress.
				PritaNex.Handler.ShowProgress(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_PrepareUC + "...", "", true, 2, this);
				PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_RetrievingDatasetPoints + "...");
	
				FillListview();
				
				PritaNex.Handler.NextProgressStep(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_RetrievingDatasetPoints + "...");
				System.Threading.Thread.Sleep(500);
				PritaNex.Handler.CloseProgress();
			}
			catch (Exception ex)
			{
				success = false;
				// Exceptions whose message starts with "INF_" in any letter case count as
				// informational. For a message "inf_No data", the first four characters upper-case
				// to "INF_", so "No data" is logged at Info level and the full message goes to
				// ErrorMsgDialog. All other exceptions are logged as errors and passed to
				// HandleException.
				if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
				{
					moLogger.Info("FillListViewStart: {0}", ex.Message.Substring(4));
					moFrmMain.ErrorMsgDialog(moFrmMain, ex.Message);
				}
				else
				{
					moLogger.Error("FillListViewStart: {0}", ex);
					moFrmMain.HandleException(moFrmMain, ex);
				}
			}
			// These cleanup steps run after both the success and the catch path. The working copy
			// is only needed while the list is being built.
			moAMEngine.DeleteTempFile(msWorkingCopyFileName);

			// The property is nulled after Stop and Dispose so that its setter detaches the Tick
			// handler.
			if (moLockTimer != null)
			{
				moLockTimer.Stop();
				moLockTimer.Dispose();
			}
			moLockTimer = null;
			moAMEngine.UnLock(AMEngine.Engine.LockTarget.Assessment, moAR.ID, "", true);

			Cursor.Current = Cursors.Default;

			RenviVik.Logging.TraceLeaveMethods(this);
			return success;
		}

		/// <summary>
		/// Rebuilds the point list from the current working copy; it must run while
		/// msWorkingCopyFileName still names an existing file. It unchecks every kind button and
		/// enables them all only when at least one merge point exists.
		/// ctAssessments_SelectionChanged then restores the chosen kind.
		/// </summary>
		private void FillListview()
		{
			RenviVik.Logging.TraceEnterMethods(this);

			ClearListView();

			List<AuditData.Merge.Series.ValuesSeriesMergePoint> oMergeTargetInfos = moAMEngine.GetMergeTargetInfosFromAssessmentWC(moAR.ID, msWorkingCopyFileName);

			btnAdaptionFlags.Checked = false;
			btnAdaptionNodes.Checked = false;
			btnNotes.Checked = false;
			btnPermissions.Checked = false;
            btnPredictionEfforts.Checked = false;
            btnReferences.Checked = false;
			btnRepetitionAnswers.Checked = false;
			btnValues.Checked = false;

			if (oMergeTargetInfos.Count > 0)
			{
				btnAdaptionFlags.Enabled = true;
				btnAdaptionNodes.Enabled = true;
				btnNotes.Enabled = true;
				btnPermissions.Enabled = true;
                btnReferences.Enabled = true;
				btnRepetitionAnswers.Enabled = true;
				btnValues.Enabled = true;
                btnPredictionEfforts.Enabled = true;
            }
			else
			{
				// With no points, -2 falls into the default branch of
				// ctAssessments_SelectionChanged, so no kind handler is replayed for an empty
				// list.
				mbtnClicked = -2;
				btnAdaptionFlags.Enabled = false;
				btnAdaptionNodes.Enabled = false;
				btnNotes.Enabled = false;
				btnPermissions.Enabled = false;
                btnPredictionEfforts.Enabled = false;
                btnReferences.Enabled = false;
				btnRepetitionAnswers.Enabled = false;
				btnValues.Enabled = false;
			}
			foreach (AuditData.Merge.Series.ValuesSeriesMergePoint oMP in oMergeTargetInfos)
			{
				ListViewItem oLVI = new ListViewItem(oMP.Name);
				// A merge point with an empty name is the root; it is shown with the localized
				// root label, which SelectRootElement later matches by text.
				if (string.IsNullOrEmpty(oMP.Name))
				{
					oLVI.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement;
				}
				// The Tag is how InstallValueSet gets back to the point's ClassNodeKey.
				oLVI.Tag = oMP;
				oLVI.ImageKey = "variable";
				oLVI.ToolTipText = oMP.ClassDescription;

				// Sub-items are added in column order: class path, description, subclass count,
				// variable count, assigned count and repetition-answer count. They are SubItems 1
				// to 6, so index 5 is the assigned count.
				oLVI.SubItems.Add(oMP.ClassPath);
				oLVI.SubItems.Add(oMP.ClassDescription);
				oLVI.SubItems.Add(oMP.SubclassCounter.ToString());
				oLVI.SubItems.Add(oMP.VariableCounter.ToString());
				oLVI.SubItems.Add(oMP.AssignedCounter.ToString());
				oLVI.SubItems.Add(oMP.RepetitionAnswersCounter.ToString());

				lvDatasetPoints.Items.Add(oLVI);
			}

			// This greys every non-root row and selects the root, which is the default for every
			// kind except values.
			SelectRootElement();

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Entry point: call it instead of ShowDialog. It stores the engine and main form first,
		/// because SetupControl, RestoreColSizes and FillctAssessments all depend on them. It
		/// restores the saved form settings, localizes, restores column widths and fills the
		/// assessments, optionally preselecting poAR, and then shows the form modally over the main
		/// form.
		/// </summary>
		public DialogResult ShowInstallDialog(AMEngine.Engine poAMEngine, frmMain poFrmMain, auditDAO.Records.DatasetsRecord poParentDSR, auditDAO.Records.AssessmentsRecord poAR)
		{

			RenviVik.Logging.TraceEnterMethods(this);

			Cursor.Current = Cursors.WaitCursor;

			moAMEngine = poAMEngine;
			moFrmMain = poFrmMain;

			// A null parent means the root: Guid.Empty is used as the parent ID in lookups and
			// installs, and the root label appears in the replace prompt.
			if (poParentDSR == null)
			{
				moParentDSR = new auditDAO.Records.DatasetsRecord { ID = System.Guid.Empty, Name = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement };
			}
			else
			{
				moParentDSR = poParentDSR;
			}

			moAMEngine.AppHandler.DynamicSettings.RestoreFormSettings(this);

			SetupControl();

			RestoreColSizes();

			FillctAssessments(poAR);

			RenviVik.Logging.TraceLeaveMethods(this);

			// Install never closes the dialog or sets DialogResult, so several datasets can be
			// installed in one session. The Close button carries DialogResult.Cancel and is the
			// CancelButton, so closing returns Cancel.
			return ShowDialog(moFrmMain);

		}

		/// <summary>
		/// Adds one node for every main-form grid row whose record is Stopped or Completed; other
		/// states are skipped. For example, grid rows that are running, stopped and completed give
		/// two nodes. Stopped nodes get a deactivated icon and completed nodes a locked icon. If
		/// poAR is not null, the node with the same ID is selected afterwards; with a null poAR,
		/// nothing is selected.
		/// </summary>
		private void FillctAssessments(auditDAO.Records.AssessmentsRecord poAR)
		{
			RenviVik.Logging.TraceEnterMethods(this);
			DevComponents.AdvTree.Node oNodeToSelect = null;

			foreach (GridRow oGR in moFrmMain.sgAssessments.PrimaryGrid.Rows)
			{

				// Every grid row's Tag must be an AssessmentsRecord, because the cast throws
				// otherwise.
				auditDAO.Records.AssessmentsRecord oAR = (auditDAO.Records.AssessmentsRecord)oGR.Tag;
				if (oAR.State == auditDAO.Records.AssessmentsRecord.AssessmentState.Stopped || oAR.State == auditDAO.Records.AssessmentsRecord.AssessmentState.Completed)
				{
					DevComponents.AdvTree.Node oNode = new DevComponents.AdvTree.Node ();
                    oNode.TagString = oAR.ID.ToString();

                    if (oAR.State == auditDAO.Records.AssessmentsRecord.AssessmentState.Stopped)
					{
						oNode.Image = moAMEngine.AppHandler.IconHandler.GetImage("assessment_deactivated", PritaNex.IconHandler.ImageSizes.Size16x16);
						oNode.Tooltip = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Deactivated;
					}
					else
					{
						oNode.Image = moAMEngine.AppHandler.IconHandler.GetImage("assessment_locked", PritaNex.IconHandler.ImageSizes.Size16x16);
						oNode.Tooltip = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Locked;
					}

                    oNode.Cells.Add(new DevComponents.AdvTree.Cell(oAR.Name));
                    oNode.Cells.Add(new DevComponents.AdvTree.Cell(oAR.Description));
                    // The node keeps the same record object the grid row holds;
                    // ctAssessments_SelectionChanged and the kind handlers read it back from
                    // SelectedNode.Tag.
                    oNode.Tag = oGR.Tag;
					ctAssessments.Nodes.Add(oNode);
					if ((poAR != null))
					{
						if (poAR.ID == oAR.ID)
						{
							oNodeToSelect = oNode;
						}
					}
				}
			}

			if ((oNodeToSelect != null))
			{
				// Loading of the points is not done here but in ctAssessments_SelectionChanged,
				// which is bound to the combo's SelectedIndexChanged.
				ctAssessments.AdvTree.SelectNode(oNodeToSelect, DevComponents.AdvTree.eTreeAction.Mouse);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		

		/// <summary>
		/// Needs a selected row, since SelectedItems[0] is read straight away; SetCreateBtnState
		/// keeps the button disabled without one. An assigned count of "0" triggers a yes/no prompt
		/// about installing an empty dataset, while "12" installs without asking. The first checked
		/// kind button decides which Install* method runs. Exceptions from any of them land in this
		/// catch.
		/// </summary>
		private void btnInstall_Click(System.Object sender, EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this);
			try
			{
				bool bOK = true;
				// Column 5 is the assigned-values count written by FillListview as an integer
				// string, so Convert.ToInt32 parses it directly.
				if (Convert.ToInt32(lvDatasetPoints.SelectedItems[0].SubItems[5].Text) == 0)
				{
					string sMessage = string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_EmptyDataset, lvDatasetPoints.SelectedItems[0].Text);
					sMessage = sMessage + System.Environment.NewLine + System.Environment.NewLine + PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_InstallEmptyDatasetYN;

						bOK = DevComponents.DotNetBar.MessageBoxEx.Show(this, sMessage, PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromAssessment, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes;
				}
				if (bOK)
				{
					// Values and repetition answers share InstallValueSet, which tells them apart
					// by btnRepetitionAnswers.Checked and mbtnClicked.
					if (btnValues.Checked)
					{
						InstallValueSet();
					}
					else if (btnRepetitionAnswers.Checked)
					{
						InstallValueSet();
					}
					else if (btnNotes.Checked)
					{
						InstallNoteSet();
					}
					else if (btnAdaptionNodes.Checked)
					{
						InstallAdaptionNodeSet();
					}
					else if (btnReferences.Checked)
					{
						InstallExternalReferenceSet();
					}
					else if (btnPermissions.Checked)
					{
						InstallPermissionSet();
					}
					else if (btnAdaptionFlags.Checked)
					{
						InstallAdaptionFlagSet();
					}
                    else if (btnPredictionEfforts.Checked)
                    {
                        InstallPredictionEfforts();
                    }
				}

			}
			catch (Exception ex)
			{
				moLogger.Error("btnInstall_Click: {0}", ex);
				moFrmMain.HandleException(this, ex);
			}

			// The Install* methods switch to the wait cursor, and this resets it on both the
			// normal and the exception path.
			Cursor.Current = Cursors.Default;

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Installs from the selected point's class node and does nothing unless exactly one row is
		/// selected. If a dataset with this name, parent and value-set extension already exists,
		/// the user must confirm replacement. Its create date and creator are carried over, the old
		/// file is uninstalled first, and the new one is installed flagged as a replacement.
		/// </summary>
		private void InstallValueSet()
		{
			RenviVik.Logging.TraceEnterMethods(this);
			if (lvDatasetPoints.SelectedItems.Count == 1)
			{
				string sCaption = PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromAssessment;
				bool b_DoNotInstall = false;
				// DateTime.MinValue and an empty creator are passed on when no dataset of this
				// name exists yet.
				DateTime oCreateDate = new DateTime();
				string sCreatedBy = "";
				bool bCheckExistingDataset = false;

				// The last argument narrows the lookup to repetition-answer datasets when that
				// kind is checked, so values and repetition answers with the same name are checked
				// separately.
				auditDAO.Records.DatasetsRecord oDatasetsRecord = moAMEngine.DAOReadDataset(txtDSName.Text, moParentDSR.ID, moAMEngine.AppHandler.BrandingSettings.ValueSetFileExtension, btnRepetitionAnswers.Checked);

				if ((oDatasetsRecord != null))
				{
					oCreateDate = oDatasetsRecord.CreateDate;
					sCreatedBy = oDatasetsRecord.CreatedBy;
					bCheckExistingDataset = true;

					var sDatasetIdentifier = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Values;
					if (btnRepetitionAnswers.Checked)
					{
						// Adds the repetition label in parentheses to the prompt; with labels
						// "Values" and "Repetition answers" it reads "Values (Repetition
						// answers)".
						sDatasetIdentifier = string.Format("{0} ({1})", sDatasetIdentifier, PritaNex.Handler.LanguageHandler.AllText.Labels.T_RepetitionAnswers);
					}

					string sMessage = string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T3_DatasetExists, sDatasetIdentifier, txtDSName.Text, moParentDSR.Name);
					sMessage = sMessage + System.Environment.NewLine + System.Environment.NewLine + PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_ReplaceDatasetYN;
					// Only an explicit No cancels; the name box gets focus so the user can change
					// the name.
					b_DoNotInstall = (DevComponents.DotNetBar.MessageBoxEx.Show(this, sMessage, PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromAssessment, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No);
				}

				if (b_DoNotInstall)
				{
					txtDSName.Focus();
				}
				else
				{
					AuditData.Merge.Series.ValuesSeriesMergePoint oInfo = (AuditData.Merge.Series.ValuesSeriesMergePoint)lvDatasetPoints.SelectedItems[0].Tag;
	
					Cursor.Current = Cursors.WaitCursor;
	
					// The lock is refreshed before the working copy is built, because
					// FillListViewStart released it after listing.
					moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Assessment, moAR.ID, moFrmMain.RecordLockDuration);
	
					// A new copy is needed because FillListViewStart already deleted the one it
					// used for listing.
					msWorkingCopyFileName = moAMEngine.CreateAssessmentWorkingCopy(moAR.ID);
	                    
					// The old dataset is removed before the install so that the new one can take
					// its name.
					if (bCheckExistingDataset)
					{
						moAMEngine.UninstallValueSetFile(oDatasetsRecord.ID);
					}
	
					// The final flag marks a repetition-answers-only install, taken from
					// mbtnClicked rather than from the button state.
					moAMEngine.InstallValueSetFromAssessment(moAR.ID, txtDSName.Text, txtDSDescription.Text, oInfo.ClassNodeKey, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Assessment, bCheckExistingDataset, oCreateDate, sCreatedBy, false, msWorkingCopyFileName, moParentDSR.ID, mbtnClicked == (int)BtnClicked.btnRepititionAnswers);
	
					if (bCheckExistingDataset)
					{
						DevComponents.DotNetBar.MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetReplaced, txtDSName.Text), sCaption, MessageBoxButtons.OK, MessageBoxIcon.Information);
					}
					else
					{
						DevComponents.DotNetBar.MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetInstalled, txtDSName.Text), sCaption, MessageBoxButtons.OK, MessageBoxIcon.Information);
					}
	
					moAMEngine.DeleteTempFile(msWorkingCopyFileName);
					// The content type passed to ReloadDatasets matches the kind that was
					// installed, so the main form refreshes the right dataset list and can find
					// the new entry by name and parent.
					if (btnRepetitionAnswers.Checked)
					{
						moFrmMain.ReloadDatasets(txtDSName.Text, moParentDSR.ID, ServiceInterchanger.Interchangers.Net.Complex.BaseInterchangerComplex.DatasetContentType.RepetitionAnswersOnly);
					}
					else
					{
						moFrmMain.ReloadDatasets(txtDSName.Text, moParentDSR.ID, ServiceInterchanger.Interchangers.Net.Complex.BaseInterchangerComplex.DatasetContentType.Values);
					}
				}
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Same flow as InstallValueSet but for the whole assessment: it does not depend on the
		/// selected row, passes Guid.Empty instead of a class node key, and uses the note-set
		/// extension, uninstall call and content type.
		/// </summary>
		private void InstallNoteSet()
		{
			RenviVik.Logging.TraceEnterMethods(this);

			string sCaption = PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromAssessment;
			bool b_DoNotInstall = false;
			DateTime oCreateDate = new DateTime();
			string sCreatedBy = "";
			bool bCheckExistingDataset = false;

			// The repetition flag is false here, so the lookup matches any note set with this name
			// under the parent.
			auditDAO.Records.DatasetsRecord oDatasetsRecord = moAMEngine.DAOReadDataset(txtDSName.Text, moParentDSR.ID, moAMEngine.AppHandler.BrandingSettings.NoteSetFileExtension, false);
			if ((oDatasetsRecord != null))
			{
				oCreateDate = oDatasetsRecord.CreateDate;
				sCreatedBy = oDatasetsRecord.CreatedBy;
				bCheckExistingDataset = true;

				string sMessage = string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T3_DatasetExists, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Notes, txtDSName.Text, moParentDSR.Name);
				sMessage = sMessage + System.Environment.NewLine + System.Environment.NewLine + PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_ReplaceDatasetYN;
				b_DoNotInstall = (DevComponents.DotNetBar.MessageBoxEx.Show(this, sMessage, PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromAssessment, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No);
			}

			if (b_DoNotInstall)
			{
				txtDSName.Focus();
			}
			else
			{
				Cursor.Current = Cursors.WaitCursor;

				moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Assessment, moAR.ID, moFrmMain.RecordLockDuration);

				msWorkingCopyFileName = moAMEngine.CreateAssessmentWorkingCopy(moAR.ID);

				if (bCheckExistingDataset)
				{
					moAMEngine.UninstallNoteSetFile(oDatasetsRecord.ID);
				}

				moAMEngine.InstallNoteSetFromAssessment(moAR.ID, txtDSName.Text, txtDSDescription.Text, System.Guid.Empty, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Assessment, bCheckExistingDataset, oCreateDate, sCreatedBy, false, msWorkingCopyFileName, moParentDSR.ID);

				if (bCheckExistingDataset)
				{
					DevComponents.DotNetBar.MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetReplaced, txtDSName.Text), sCaption, MessageBoxButtons.OK, MessageBoxIcon.Information);
				}
				else
				{
					DevComponents.DotNetBar.MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetInstalled, txtDSName.Text), sCaption, MessageBoxButtons.OK, MessageBoxIcon.Information);
				}

				moAMEngine.DeleteTempFile(msWorkingCopyFileName);
				moFrmMain.ReloadDatasets(txtDSName.Text, moParentDSR.ID, ServiceInterchanger.Interchangers.Net.Complex.BaseInterchangerComplex.DatasetContentType.Notes);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Same flow as InstallNoteSet, with the adaption-node extension, uninstall and install
		/// calls and content type.
		/// </summary>
		private void InstallAdaptionNodeSet()
		{
			RenviVik.Logging.TraceEnterMethods(this);

			string sCaption = PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromAssessment;
			bool b_DoNotInstall = false;
			DateTime oCreateDate = new DateTime();
			string sCreatedBy = "";
			bool bCheckExistingDataset = false;

			auditDAO.Records.DatasetsRecord oDatasetsRecord = moAMEngine.DAOReadDataset(txtDSName.Text, moParentDSR.ID, moAMEngine.AppHandler.BrandingSettings.AdaptionNodeSetFileExtension, false);
			if ((oDatasetsRecord != null))
			{
				oCreateDate = oDatasetsRecord.CreateDate;
				sCreatedBy = oDatasetsRecord.CreatedBy;
				bCheckExistingDataset = true;

				string sMessage = string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T3_DatasetExists, PritaNex.Handler.LanguageHandler.AllText.Labels.T_AdaptionNodes, txtDSName.Text, moParentDSR.Name);
				sMessage = sMessage + System.Environment.NewLine + System.Environment.NewLine + PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_ReplaceDatasetYN;
				b_DoNotInstall = (DevComponents.DotNetBar.MessageBoxEx.Show(this, sMessage, PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromAssessment, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No);
			}

			if (b_DoNotInstall)
			{
				txtDSName.Focus();
			}
			else
			{
				Cursor.Current = Cursors.WaitCursor;

				moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Assessment, moAR.ID, moFrmMain.RecordLockDuration);

				msWorkingCopyFileName = moAMEngine.CreateAssessmentWorkingCopy(moAR.ID);

				if (bCheckExistingDataset)
				{
					moAMEngine.UninstallAdaptionNodeSetFile(oDatasetsRecord.ID);
				}

				moAMEngine.InstallAdaptionNodeSetFromAssessment(moAR.ID, txtDSName.Text, txtDSDescription.Text, System.Guid.Empty, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Assessment, bCheckExistingDataset, oCreateDate, sCreatedBy, false, msWorkingCopyFileName, moParentDSR.ID);

				if (bCheckExistingDataset)
				{
					DevComponents.DotNetBar.MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetReplaced, txtDSName.Text), sCaption, MessageBoxButtons.OK, MessageBoxIcon.Information);
				}
				else
				{
					DevComponents.DotNetBar.MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetInstalled, txtDSName.Text), sCaption, MessageBoxButtons.OK, MessageBoxIcon.Information);
				}

				moAMEngine.DeleteTempFile(msWorkingCopyFileName);
				moFrmMain.ReloadDatasets(txtDSName.Text, moParentDSR.ID, ServiceInterchanger.Interchangers.Net.Complex.BaseInterchangerComplex.DatasetContentType.AdaptionNodes);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Same flow as InstallNoteSet, with the adaption-flag extension, uninstall and install
		/// calls and content type.
		/// </summary>
		private void InstallAdaptionFlagSet()
		{
			RenviVik.Logging.TraceEnterMethods(this);

			string sCaption = PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromAssessment;
			bool b_DoNotInstall = false;
			DateTime oCreateDate = new DateTime();
			string sCreatedBy = "";
			bool bCheckExistingDataset = false;

			auditDAO.Records.DatasetsRecord oDatasetsRecord = moAMEngine.DAOReadDataset(txtDSName.Text, moParentDSR.ID, moAMEngine.AppHandler.BrandingSettings.AdaptionFlagSetFileExtension, false);
			if ((oDatasetsRecord != null))
			{
				oCreateDate = oDatasetsRecord.CreateDate;
				sCreatedBy = oDatasetsRecord.CreatedBy;
				bCheckExistingDataset = true;

				string sMessage = string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T3_DatasetExists, PritaNex.Handler.LanguageHandler.AllText.Labels.T_AdaptionFlags, txtDSName.Text, moParentDSR.Name);
				sMessage = sMessage + System.Environment.NewLine + System.Environment.NewLine + PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_ReplaceDatasetYN;
				b_DoNotInstall = (DevComponents.DotNetBar.MessageBoxEx.Show(this, sMessage, PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromAssessment, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No);
			}

			if (b_DoNotInstall)
			{
				txtDSName.Focus();
			}
			else
			{
				Cursor.Current = Cursors.WaitCursor;

				moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Assessment, moAR.ID, moFrmMain.RecordLockDuration);

				msWorkingCopyFileName = moAMEngine.CreateAssessmentWorkingCopy(moAR.ID);

				if (bCheckExistingDataset)
				{
					moAMEngine.UninstallAdaptionFlagSetFile(oDatasetsRecord.ID);
				}

				moAMEngine.InstallAdaptionFlagSetFromAssessment(moAR.ID, txtDSName.Text, txtDSDescription.Text, System.Guid.Empty, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Assessment, bCheckExistingDataset, oCreateDate, sCreatedBy, false, msWorkingCopyFileName, moParentDSR.ID);

				if (bCheckExistingDataset)
				{
					DevComponents.DotNetBar.MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetReplaced, txtDSName.Text), sCaption, MessageBoxButtons.OK, MessageBoxIcon.Information);
				}
				else
				{
					DevComponents.DotNetBar.MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetInstalled, txtDSName.Text), sCaption, MessageBoxButtons.OK, MessageBoxIcon.Information);
				}

				moAMEngine.DeleteTempFile(msWorkingCopyFileName);
				moFrmMain.ReloadDatasets(txtDSName.Text, moParentDSR.ID, ServiceInterchanger.Interchangers.Net.Complex.BaseInterchangerComplex.DatasetContentType.AdaptionFlags);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

        /// <summary>
        /// Same flow as InstallNoteSet, with the prediction-effort extension and calls. Its message
        /// captions use the prediction-efforts install label instead of the assessment one.
        /// </summary>
        private void InstallPredictionEfforts()
        {
            RenviVik.Logging.TraceEnterMethods(this);

            string sCaption = PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromPredictionEfforts;
            bool b_DoNotInstall = false;
            DateTime oCreateDate = new DateTime();
            string sCreatedBy = "";
            bool bCheckExistingDataset = false;

            auditDAO.Records.DatasetsRecord oDatasetsRecord = moAMEngine.DAOReadDataset(txtDSName.Text, moParentDSR.ID, moAMEngine.AppHandler.BrandingSettings.PredictedEffortSetFileExtension, false);
            if ((oDatasetsRecord != null))
            {
                oCreateDate = oDatasetsRecord.CreateDate;
                sCreatedBy = oDatasetsRecord.CreatedBy;
                bCheckExistingDataset = true;

                string sMessage = string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T3_DatasetExists, PritaNex.Handler.LanguageHandler.AllText.Labels.T_AdaptionFlags, txtDSName.Text, moParentDSR.Name);
                sMessage = sMessage + System.Environment.NewLine + System.Environment.NewLine + PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_ReplaceDatasetYN;
                b_DoNotInstall = (DevComponents.DotNetBar.MessageBoxEx.Show(this, sMessage, PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromPredictionEfforts, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No);
            }

            if (b_DoNotInstall)
            {
                txtDSName.Focus();
            }
            else
            {
                Cursor.Current = Cursors.WaitCursor;

                moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Assessment, moAR.ID, moFrmMain.RecordLockDuration);

                msWorkingCopyFileName = moAMEngine.CreateAssessmentWorkingCopy(moAR.ID);

                if (bCheckExistingDataset)
                {
                    moAMEngine.UninstallPredictionEffortSetFile(oDatasetsRecord.ID);
                }

                moAMEngine.InstallPredictionEffortSetFromAssessment(moAR.ID, txtDSName.Text, txtDSDescription.Text, System.Guid.Empty, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Assessment, bCheckExistingDataset, oCreateDate, sCreatedBy, false, msWorkingCopyFileName, moParentDSR.ID);

                if (bCheckExistingDataset)
                {
                    DevComponents.DotNetBar.MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetReplaced, txtDSName.Text), sCaption, MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                else
                {
                    DevComponents.DotNetBar.MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetInstalled, txtDSName.Text), sCaption, MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                moAMEngine.DeleteTempFile(msWorkingCopyFileName);
                moFrmMain.ReloadDatasets(txtDSName.Text, moParentDSR.ID, ServiceInterchanger.Interchangers.Net.Complex.BaseInterchangerComplex.DatasetContentType.PredictedEfforts);
            }

            RenviVik.Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Same flow as InstallNoteSet, with the external-reference extension, uninstall and
        /// install calls and content type.
        /// </summary>
        private void InstallExternalReferenceSet()
		{
			RenviVik.Logging.TraceEnterMethods(this);

			string sCaption = PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromAssessment;
			bool b_DoNotInstall = false;
			DateTime oCreateDate = new DateTime();
			string sCreatedBy = "";
			bool bCheckExistingDataset = false;

			auditDAO.Records.DatasetsRecord oDatasetsRecord = moAMEngine.DAOReadDataset(txtDSName.Text, moParentDSR.ID, moAMEngine.AppHandler.BrandingSettings.ReferenceSetFileExtension, false);
			if ((oDatasetsRecord != null))
			{
				oCreateDate = oDatasetsRecord.CreateDate;
				sCreatedBy = oDatasetsRecord.CreatedBy;
				bCheckExistingDataset = true;

				string sMessage = string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T3_DatasetExists, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Permissions, txtDSName.Text, moParentDSR.Name);
				sMessage = sMessage + System.Environment.NewLine + System.Environment.NewLine + PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_ReplaceDatasetYN;
				b_DoNotInstall = (DevComponents.DotNetBar.MessageBoxEx.Show(this, sMessage, PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromAssessment, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No);
			}

			if (b_DoNotInstall)
			{
				txtDSName.Focus();
			}
			else
			{
				Cursor.Current = Cursors.WaitCursor;

				moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Assessment, moAR.ID, moFrmMain.RecordLockDuration);

				msWorkingCopyFileName = moAMEngine.CreateAssessmentWorkingCopy(moAR.ID);

				if (bCheckExistingDataset)
				{
					moAMEngine.UninstallExternalReferenceSetFile(oDatasetsRecord.ID);
				}

				moAMEngine.InstallExternalReferenceSetFromAssessment(moAR.ID, txtDSName.Text, txtDSDescription.Text, System.Guid.Empty, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Assessment, bCheckExistingDataset, oCreateDate, sCreatedBy, false, msWorkingCopyFileName, moParentDSR.ID);

				if (bCheckExistingDataset)
				{
					DevComponents.DotNetBar.MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetReplaced, txtDSName.Text), sCaption, MessageBoxButtons.OK, MessageBoxIcon.Information);
				}
				else
				{
					DevComponents.DotNetBar.MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetInstalled, txtDSName.Text), sCaption, MessageBoxButtons.OK, MessageBoxIcon.Information);
				}

				moAMEngine.DeleteTempFile(msWorkingCopyFileName);
				moFrmMain.ReloadDatasets(txtDSName.Text, moParentDSR.ID, ServiceInterchanger.Interchangers.Net.Complex.BaseInterchangerComplex.DatasetContentType.ExternalReferences);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Same flow as InstallNoteSet, with the permission-set extension, uninstall and install
		/// calls and content type.
		/// </summary>
		private void InstallPermissionSet()
		{
			RenviVik.Logging.TraceEnterMethods(this);

			string sCaption = PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromAssessment;
			bool b_DoNotInstall = false;
			DateTime oCreateDate = new DateTime();
			string sCreatedBy = "";
			bool bCheckExistingDataset = false;

			auditDAO.Records.DatasetsRecord oDatasetsRecord = moAMEngine.DAOReadDataset(txtDSName.Text, moParentDSR.ID, moAMEngine.AppHandler.BrandingSettings.PermissionSetFileExtension, false);
			if ((oDatasetsRecord != null))
			{
				oCreateDate = oDatasetsRecord.CreateDate;
				sCreatedBy = oDatasetsRecord.CreatedBy;
				bCheckExistingDataset = true;

				string sMessage = string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T3_DatasetExists, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Permissions, txtDSName.Text, moParentDSR.Name);
				sMessage = sMessage + System.Environment.NewLine + System.Environment.NewLine + PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_ReplaceDatasetYN;
				b_DoNotInstall = (DevComponents.DotNetBar.MessageBoxEx.Show(this, sMessage, PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromAssessment, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No);
			}

			if (b_DoNotInstall)
			{
				txtDSName.Focus();
			}
			else
			{
				Cursor.Current = Cursors.WaitCursor;

				moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Assessment, moAR.ID, moFrmMain.RecordLockDuration);

				msWorkingCopyFileName = moAMEngine.CreateAssessmentWorkingCopy(moAR.ID);

				if (bCheckExistingDataset)
				{
					moAMEngine.UninstallPermissionSetFile(oDatasetsRecord.ID);
				}

				moAMEngine.InstallPermissionSetFromAssessment(moAR.ID, txtDSName.Text, txtDSDescription.Text, System.Guid.Empty, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Assessment, bCheckExistingDataset, oCreateDate, sCreatedBy, false, msWorkingCopyFileName, moParentDSR.ID);

				if (bCheckExistingDataset)
				{
					DevComponents.DotNetBar.MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetReplaced, txtDSName.Text), sCaption, MessageBoxButtons.OK, MessageBoxIcon.Information);
				}
				else
				{
					DevComponents.DotNetBar.MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetInstalled, txtDSName.Text), sCaption, MessageBoxButtons.OK, MessageBoxIcon.Information);
				}

				moAMEngine.DeleteTempFile(msWorkingCopyFileName);
				moFrmMain.ReloadDatasets(txtDSName.Text, moParentDSR.ID, ServiceInterchanger.Interchangers.Net.Complex.BaseInterchangerComplex.DatasetContentType.Permissions);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// In values mode the dataset name follows the selected row: row "Customers" in assessment
		/// "Q1" gives "Customers_Q1". In repetition mode only the icon changes and the name is
		/// kept. In every mode a greyed row is deselected as soon as it is picked, so only the root
		/// stays selectable outside values mode.
		/// </summary>
		private void lvDatasetPoints_SelectedIndexChanged(System.Object sender, EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this);
			try
			{
				if (lvDatasetPoints.SelectedItems.Count > 0)
				{
					if (mbtnClicked == (int)BtnClicked.btnVaues || mbtnClicked == (int)BtnClicked.btnRepititionAnswers)
					{
						if (mbtnClicked == (int)BtnClicked.btnVaues)
						{
							txtDSName.Text = lvDatasetPoints.SelectedItems[0].Text + "_" + ((auditDAO.Records.AssessmentsRecord)ctAssessments.SelectedNode.Tag).Name;
							lblDSDescription.Image = moAMEngine.AppHandler.IconHandler.GetImage("variable", PritaNex.IconHandler.ImageSizes.Size24x24);
						}
						else
						{
							lblDSDescription.Image = moAMEngine.AppHandler.IconHandler.GetImage("variable-repetition", PritaNex.IconHandler.ImageSizes.Size24x24);
						}
					}
					// LightGray is the marker SelectRootElement puts on rows that may not be
					// chosen; the deselection raises this event again with an empty selection.
					if (lvDatasetPoints.SelectedItems[0].ForeColor == Color.LightGray)
					{
						lvDatasetPoints.SelectedItems[0].Selected = false;
					}
				}
				SetCreateBtnState();
			}
			catch (Exception ex)
			{
				moLogger.Error("lvDatasetPoints_SelectedIndexChanged: {0}", ex);
				moFrmMain.HandleException(this, ex);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Install is enabled only when all three hold: an assessment is selected, a row is
		/// selected and the name is not empty. For example, a selected root row with an empty name
		/// leaves it disabled.
		/// </summary>
		private void SetCreateBtnState()
		{
			RenviVik.Logging.TraceEnterMethods(this);
			btnInstall.Enabled = false;
			
			if (ctAssessments.SelectedNode != null)
			{
				btnInstall.Enabled = lvDatasetPoints.SelectedItems.Count > 0 && txtDSName.TextLength > 0;
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Saves the column widths and form settings when the dialog closes. A failure is reported
		/// but does not cancel the close.
		/// </summary>
		private void frmCreateValueActionsetDialog_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this);
			try
			{
				SaveColSizes();
				moAMEngine.AppHandler.DynamicSettings.SetFormSettings(this);
			}
			catch (Exception ex)
			{
				moLogger.Error("FormClosing: {0}", ex);
				moFrmMain.HandleException(this, ex);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Re-reads the assessment by ID. The fresh record, or null, goes back through poARByRef.
		/// It returns true only when the read gave null, after telling the user that the assessment
		/// is archived or deleted.
		/// </summary>
		private bool IsAssessmentDeleted(ref auditDAO.Records.AssessmentsRecord poARByRef, auditDAO.Records.AssessmentsRecord poAR)
		{
			RenviVik.Logging.TraceEnterMethods(this);
			bool bRefresh = false;

			poARByRef = moAMEngine.DAOReadAssessmentById(poAR.ID);
			if ((poARByRef == null))
			{
				string sMessage = string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_AssessmentIsArchivedOrDeleted, poAR.Name);
				moFrmMain.InfoMsgDialog(this, sMessage);
				bRefresh = true;
			}

			RenviVik.Logging.TraceLeaveMethods(this);
			return bRefresh;
		}

		/// <summary>
		/// Keeps the assessment lock alive while a timer is attached. On failure the timer is
		/// stopped before reporting so that the error does not repeat on every tick.
		/// </summary>
		private void moLockTimer_Tick(System.Object sender, EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this);
			try
			{
				moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Assessment, moAR.ID, moFrmMain.RecordLockDuration);
			}
			catch (Exception ex)
			{
				moLockTimer.Stop();
				moLogger.Error(ex, "moLockTimer_Tick: {0}", ex.Message);
				moFrmMain.HandleException(this, ex, true);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Pattern shared by every kind handler: store the kind code, check only this button, grey
		/// all rows except the root, show the kind's icon and, once an assessment exists, propose
		/// "&lt;kind label&gt;_&lt;assessment name&gt;", for example "Permissions_Q1", and focus
		/// the name box.
		/// </summary>
		private void btnPermissions_Click(System.Object sender, EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this);
			try
			{
				mbtnClicked = (int)BtnClicked.btnPermissions;
				btnValues.Checked = false;
				btnNotes.Checked = false;
				btnAdaptionNodes.Checked = false;
				btnReferences.Checked = false;
				btnPermissions.Checked = true;
				btnAdaptionFlags.Checked = false;
				btnRepetitionAnswers.Checked = false;
                btnPredictionEfforts.Checked = false;
                SelectRootElement();
				lblDSDescription.Image = moAMEngine.AppHandler.IconHandler.GetImage("user_group", PritaNex.IconHandler.ImageSizes.Size24x24);
				if ((moAR != null))
				{
					// The name is taken from the combo's selected node rather than from moAR, so a
					// node must be selected whenever moAR is set.
					txtDSName.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Permissions + "_" + ((auditDAO.Records.AssessmentsRecord)ctAssessments.SelectedNode.Tag).Name;
					GUIFunctions.SetFocus(txtDSName);
				}
				SetCreateBtnState();
			}
			catch (Exception ex)
			{
				moLogger.Error("btnPermissions_Click: {0}", ex);
				moFrmMain.HandleException(this, ex);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Same pattern as btnPermissions_Click, for adaption nodes.
		/// </summary>
		private void btnAdaptionNodes_Click(System.Object sender, EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this);
			try
			{
				mbtnClicked = (int)BtnClicked.btnAdaptionNodes;
				btnValues.Checked = false;
				btnNotes.Checked = false;
				btnAdaptionNodes.Checked = true;
				btnReferences.Checked = false;
				btnPermissions.Checked = false;
				btnAdaptionFlags.Checked = false;
				btnRepetitionAnswers.Checked = false;
                btnPredictionEfforts.Checked = false;
                SelectRootElement();
				lblDSDescription.Image = moAMEngine.AppHandler.IconHandler.GetImage("keyboard", PritaNex.IconHandler.ImageSizes.Size24x24);
				if ((moAR != null))
				{
					txtDSName.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_AdaptionNodes + "_" + ((auditDAO.Records.AssessmentsRecord)ctAssessments.SelectedNode.Tag).Name;
					GUIFunctions.SetFocus(txtDSName);
				}
				SetCreateBtnState();
			}
			catch (Exception ex)
			{
				moLogger.Error("btnAdaptionNodes_Click: {0}", ex);
				moFrmMain.HandleException(this, ex);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}
		/// <summary>
		/// Does nothing on an empty list. Otherwise it clears the selection, selects the row whose
		/// text equals the root label and greys and deselects every other row. Only btnValues_Click
		/// restores their black text.
		/// </summary>
		private void SelectRootElement()
		{
			if (lvDatasetPoints.Items.Count > 0)
			{
				lvDatasetPoints.SelectedItems.Clear();
				foreach (ListViewItem oLVI in lvDatasetPoints.Items)
				{
					// Nulls on either side are compared as empty strings.
					if ((oLVI.Text ?? "") == (PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement ?? ""))
					{
						oLVI.Selected = true;
					}
					else
					{
						oLVI.ForeColor = Color.LightGray;
						foreach (ListViewItem.ListViewSubItem oLVISI in oLVI.SubItems)
						{
							oLVISI.ForeColor = Color.LightGray;
						}
						oLVI.Selected = false;
					}
				}
			}
		}

		/// <summary>
		/// Values is the only kind in which every row can be chosen. If an assessment is selected
		/// but the list is still empty, the points are loaded first. Otherwise the root is selected
		/// when nothing is, a name is proposed from the selected row, and all non-root rows get
		/// black text back so that they pass the LightGray check in
		/// lvDatasetPoints_SelectedIndexChanged.
		/// </summary>
		private void btnValues_Click(System.Object sender, EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this);
			try
			{
				mbtnClicked = (int)BtnClicked.btnVaues;
				btnValues.Checked = true;
				btnNotes.Checked = false;
				btnAdaptionNodes.Checked = false;
				btnReferences.Checked = false;
				btnPermissions.Checked = false;
				btnAdaptionFlags.Checked = false;
				btnRepetitionAnswers.Checked = false;
                btnPredictionEfforts.Checked = false;
                lblDSDescription.Image = moAMEngine.AppHandler.IconHandler.GetImage("variable", PritaNex.IconHandler.ImageSizes.Size24x24);
				if ((ctAssessments.SelectedNode != null) && lvDatasetPoints.Items.Count == 0)
				{
					FillListViewStart(((auditDAO.Records.AssessmentsRecord)ctAssessments.SelectedNode.Tag).ID);
				}
				else if (lvDatasetPoints.Items.Count > 0)
				{
					if (lvDatasetPoints.SelectedItems.Count == 0)
					{
						SelectRootElement();
					}
					if (lvDatasetPoints.SelectedItems.Count > 0)
					{
						txtDSName.Text = lvDatasetPoints.SelectedItems[0].Text + "_" + ((auditDAO.Records.AssessmentsRecord)ctAssessments.SelectedNode.Tag).Name;
						GUIFunctions.SetFocus(txtDSName);
					}
					foreach (ListViewItem oLVI in lvDatasetPoints.Items)
					{
						// With MultiSelect off, selecting the root deselects any other row. In
						// values mode the selection event then renames the dataset after the root
						// row.
						if ((oLVI.Text ?? "") == (PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement ?? ""))
						{
							oLVI.Selected = true;
						}
						else
						{
							oLVI.ForeColor = Color.Black;
							foreach (ListViewItem.ListViewSubItem oLVISI in oLVI.SubItems)
							{
								oLVISI.ForeColor = Color.Black;
							}
						}
					}
				}

				SetCreateBtnState();
			}
			catch (Exception ex)
			{
				moLogger.Error("btnValues_Click: {0}", ex);
				moFrmMain.HandleException(this, ex);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Same pattern as btnPermissions_Click, for notes.
		/// </summary>
		private void btnNotes_Click(System.Object sender, EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this);
			try
			{
				mbtnClicked = (int)BtnClicked.btnNotes;
				btnValues.Checked = false;
				btnNotes.Checked = true;
				btnAdaptionNodes.Checked = false;
				btnReferences.Checked = false;
				btnPermissions.Checked = false;
				btnAdaptionFlags.Checked = false;
				btnRepetitionAnswers.Checked = false;
                btnPredictionEfforts.Checked = false;
                SelectRootElement();
				lblDSDescription.Image = moAMEngine.AppHandler.IconHandler.GetImage("note_text", PritaNex.IconHandler.ImageSizes.Size24x24);
				if ((moAR != null))
				{
					txtDSName.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Notes + "_" + ((auditDAO.Records.AssessmentsRecord)ctAssessments.SelectedNode.Tag).Name;
					GUIFunctions.SetFocus(txtDSName);
				}
				SetCreateBtnState();
			}
			catch (Exception ex)
			{
				moLogger.Error("btnNotes_Click: {0}", ex);
				moFrmMain.HandleException(this, ex);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Same pattern as btnPermissions_Click, for external references.
		/// </summary>
		private void btnReferences_Click(System.Object sender, EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this);
			try
			{
				mbtnClicked = (int)BtnClicked.btnReferences;
				btnValues.Checked = false;
				btnNotes.Checked = false;
				btnAdaptionNodes.Checked = false;
				btnReferences.Checked = true;
				btnPermissions.Checked = false;
				btnAdaptionFlags.Checked = false;
				btnRepetitionAnswers.Checked = false;
                btnPredictionEfforts.Checked = false;
                SelectRootElement();
				lblDSDescription.Image = moAMEngine.AppHandler.IconHandler.GetImage("external_reference", PritaNex.IconHandler.ImageSizes.Size24x24);
				if ((moAR != null))
				{
					txtDSName.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_ExternalReferences + "_" + ((auditDAO.Records.AssessmentsRecord)ctAssessments.SelectedNode.Tag).Name;
					GUIFunctions.SetFocus(txtDSName);
				}
				SetCreateBtnState();
			}
			catch (Exception ex)
			{
				moLogger.Error("btnReferences_Click: {0}", ex);
				moFrmMain.HandleException(this, ex);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Rebuilds everything for the newly selected assessment. It sets moAR first because
		/// FillListViewStart and the replayed handler read it. FillListview unchecks all kind
		/// buttons, so after a successful load the kind stored in mbtnClicked is replayed: -1 and
		/// values go to btnValues_Click. Any code without a case, such as -2 after an empty list or
		/// the prediction-efforts code, only selects the root row.
		/// </summary>
		private void ctAssessments_SelectionChanged(object sender, System.EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this);
			try
            {
				ClearListView();

				moAR = (auditDAO.Records.AssessmentsRecord)ctAssessments.SelectedNode.Tag;
                if (FillListViewStart(moAR.ID))
                {
                    switch (mbtnClicked)
					{
						case -1:
						case (int)BtnClicked.btnVaues:
							btnValues_Click(null, null);
							break;
						case (int)BtnClicked.btnPermissions:
							btnPermissions_Click(null, null);
							break;
						case (int)BtnClicked.btnRepititionAnswers:
							btnRepetionAnswers_Click(null, null);
							break;
						case (int)BtnClicked.btnAdaptionFlags:
							btnAdaptionFlags_Click(null, null);
							break;
						case (int)BtnClicked.btnAdaptionNodes:
							btnAdaptionNodes_Click(null, null);
							break;
						case (int)BtnClicked.btnNotes:
							btnNotes_Click(null, null);
							break;
						case (int)BtnClicked.btnReferences:
							btnReferences_Click(null, null);
							break;
						default:
							SelectRootElement();
							break;
					}
				}

				// For example, TemplateName "Base", identity "B-01" and a version that prints as
				// "2,1" give "Base - B-01 - " followed by the version label and "2.1", because
				// commas in the version text become dots.
				txtDSDescription.Text = (moAR.TemplateName + " - " + moAR.TemplateIdentity + " - " + PritaNex.Handler.LanguageHandler.AllText.Labels.T_Version + moAR.TemplateVersion.ToString().Replace(",", "."));
				SetCreateBtnState();
			}
			catch (Exception ex)
			{
				moLogger.Error("ctAssessments_SelectionChanged: {0}", ex);
				moFrmMain.HandleException(this, ex);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Focus starts in the assessment combo, since nothing else can be used before an
		/// assessment is chosen.
		/// </summary>
		private void frmCreateActionsetDialog_Shown(object sender, System.EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this);
			try
			{
				ctAssessments.Focus();
			}
			catch (Exception ex)
			{
				moLogger.Error("Shown: {0}", ex);
				moFrmMain.HandleException(this, ex);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Re-checks the Install state on every edit, so clearing the name disables Install.
		/// </summary>
		private void txtDSName_TextChanged(object sender, System.EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this);
			try
			{
				SetCreateBtnState();
			}
			catch (Exception ex)
			{
				moLogger.Error("txtDSName_TextChanged: {0}", ex);
				moFrmMain.HandleException(this, ex);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Same pattern as btnPermissions_Click, for adaption flags.
		/// </summary>
		private void btnAdaptionFlags_Click(System.Object sender, EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this);
			try
			{
				mbtnClicked = (int)BtnClicked.btnAdaptionFlags;
				btnValues.Checked = false;
				btnNotes.Checked = false;
				btnAdaptionNodes.Checked = false;
				btnReferences.Checked = false;
				btnPermissions.Checked = false;
				btnAdaptionFlags.Checked = true;
				btnRepetitionAnswers.Checked = false;
                btnPredictionEfforts.Checked = false;
                SelectRootElement();
				lblDSDescription.Image = moAMEngine.AppHandler.IconHandler.GetImage("eye-remove", PritaNex.IconHandler.ImageSizes.Size24x24);
				if ((moAR != null))
				{
					txtDSName.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_AdaptionFlags + "_" + ((auditDAO.Records.AssessmentsRecord)ctAssessments.SelectedNode.Tag).Name;
					GUIFunctions.SetFocus(txtDSName);
				}
				SetCreateBtnState();
			}
			catch (Exception ex)
			{
				moLogger.Error("btnAdaptionFlags_Click: {0}", ex);
				moFrmMain.HandleException(this, ex);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Same pattern as btnPermissions_Click. The proposed name uses the repetition-answers-only
		/// label, and the rows stay limited to the root as with the other non-values kinds.
		/// </summary>
		private void btnRepetionAnswers_Click(System.Object sender, EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this);
			try
			{
				mbtnClicked = (int)BtnClicked.btnRepititionAnswers;
				btnValues.Checked = false;
				btnNotes.Checked = false;
				btnAdaptionNodes.Checked = false;
				btnReferences.Checked = false;
				btnPermissions.Checked = false;
				btnAdaptionFlags.Checked = false;
				btnRepetitionAnswers.Checked = true;
                btnPredictionEfforts.Checked = false;
                SelectRootElement();
				lblDSDescription.Image = moAMEngine.AppHandler.IconHandler.GetImage("variable-repetition", PritaNex.IconHandler.ImageSizes.Size24x24);
				if ((moAR != null))
				{
					txtDSName.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RepitionAnswersOnly + "_" + ((auditDAO.Records.AssessmentsRecord)ctAssessments.SelectedNode.Tag).Name;
					GUIFunctions.SetFocus(txtDSName);
				}
				SetCreateBtnState();
			}
			catch (Exception ex)
			{
				moLogger.Error("btnValues_Click: {0}", ex);
				moFrmMain.HandleException(this, ex);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}
        
		/// <summary>
		/// Same pattern as btnPermissions_Click, for prediction efforts.
		/// </summary>
		private void btnPredictionEfforts_Click(System.Object sender, EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this);
			try
			{
				mbtnClicked = (int)BtnClicked.btnPredictionEfforts;
                btnValues.Checked = false;
				btnNotes.Checked = false;
				btnAdaptionNodes.Checked = false;
				btnReferences.Checked = false;
				btnPermissions.Checked = false;
				btnAdaptionFlags.Checked = false;
				btnRepetitionAnswers.Checked = false;
                btnPredictionEfforts.Checked = true;
                SelectRootElement();
                lblDSDescription.Image = moAMEngine.AppHandler.IconHandler.GetImage("time-prediction", PritaNex.IconHandler.ImageSizes.Size24x24);
                if ((moAR != null))
                {
                    txtDSName.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_PredictionEfforts + "_" + ((auditDAO.Records.AssessmentsRecord)ctAssessments.SelectedNode.Tag).Name;
                    GUIFunctions.SetFocus(txtDSName);
                }
                SetCreateBtnState();
			}
			catch (Exception ex)
			{
				moLogger.Error("btnPredictionEfforts_Click: {0}", ex);
				moFrmMain.HandleException(this, ex);
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Reads each column width from a settings key made of the list name, ".CS_" and the column
		/// index, for example "lvDatasetPoints.CS_0" for the first column. The current width is the
		/// default. Keys depend on column order, so reordering columns applies saved widths to the
		/// wrong headers.
		/// </summary>
		private void RestoreColSizes()
		{
			RenviVik.Logging.TraceEnterMethods(this);

			int nCounter = 0;
			foreach (ColumnHeader columnHeader in lvDatasetPoints.Columns)
			{
				columnHeader.Width = (int)moAMEngine.AppHandler.DynamicSettings.RestoreNumericValue(lvDatasetPoints.Name + ".CS_" + nCounter, Convert.ToInt64(columnHeader.Width));
				nCounter++;
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Writes the widths under the same keys RestoreColSizes reads, in the same column order.
		/// </summary>
		private void SaveColSizes()
		{
			RenviVik.Logging.TraceEnterMethods(this);

			int nCounter = 0;
			foreach (ColumnHeader columnHeader in lvDatasetPoints.Columns)
			{
				moAMEngine.AppHandler.DynamicSettings.SetNumericValue(lvDatasetPoints.Name + ".CS_" + nCounter, Convert.ToInt64(columnHeader.Width));
				nCounter++;
			}

			RenviVik.Logging.TraceLeaveMethods(this);
		}
	}
}
