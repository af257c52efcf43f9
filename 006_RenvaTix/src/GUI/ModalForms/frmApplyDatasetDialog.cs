/*
 * Shows a modal dialog that applies a stored dataset (values, actions, notes, adaption nodes,
 * external references, permissions, adaption flags or predicted efforts) to an open assessment
 * container. ShowImportDialog must be called after the caller has set AssessmentContainer,
 * FQLocalWorkingCopyHistoryFile and HistoryLogNameInZip; it fills the target list, builds the
 * dataset tree through TreeDatasetController and then opens the form modally. Picking a tree node
 * sets msDSname and msSplitAllowedNames, and RefreshListView uses them to grey out or select rows
 * in the target list. The apply button downloads the chosen dataset into the temp folder,
 * deserializes it and merges it into the container. It then writes two history logs into the
 * history zip and shows the merge log. Column widths and form settings are restored on open and
 * saved on closing.
 */
using RenvaTix.GUIControllers;
using System;
using System.IO;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using AuditData.Merge;
using AuditHandler.Archive;
using AuditData;
using System.Linq;

using AuditData.Merge.Series;
using ICSharpCode.SharpZipLib.Zip;

namespace RenvaTix.GUI.ModalForms
{
    /// <summary>
    /// Modal form whose controls are created in InitializeComponent and whose runtime state comes
    /// from ShowImportDialog; tree selection, list selection and the apply button all act on the
    /// same fields (msDSname, msSplitAllowedNames, the active tree record and the selected list
    /// row).
    /// </summary>
    public class frmApplyDatasetDialog : Form
    {

        /// <summary>
        /// Only builds the controls; engine, assessment record and user data stay null until
        /// ShowImportDialog runs, so the event handlers depend on that call coming first.
        /// </summary>
        public frmApplyDatasetDialog()
            {
            InitializeComponent();
            }

        #region Designer

        /// <summary>
        /// Container for designer components; Dispose releases it together with the form.
        /// </summary>
        private System.ComponentModel.IContainer components;
        internal DevComponents.DotNetBar.LabelX lblItem;
        internal DevComponents.DotNetBar.PanelEx PanelEx1;
        internal DevComponents.DotNetBar.ButtonX btnApply;
        internal DevComponents.DotNetBar.ButtonX btnClose;
        internal DevComponents.DotNetBar.Controls.GroupPanel GroupPanel1;
        internal DevComponents.DotNetBar.Controls.GroupPanel GroupPanel2;
        /// <summary>
        /// Target list: one row per value merge point, with the point object kept in each row's Tag
        /// and seven columns (name, class path, description, subclass, variable, assigned and
        /// repetition counters).
        /// </summary>
        internal DevComponents.DotNetBar.Controls.ListViewEx lvDatasetPoints;
        internal System.Windows.Forms.ColumnHeader ColumnHeader1;
        internal System.Windows.Forms.ColumnHeader ColumnHeader4;
        internal System.Windows.Forms.ColumnHeader ColumnHeader6;
        internal System.Windows.Forms.ColumnHeader ColumnHeader2;
        internal System.Windows.Forms.ColumnHeader ColumnHeader3;
        internal System.Windows.Forms.ColumnHeader ColumnHeader5;
        internal DevComponents.DotNetBar.Controls.GroupPanel GroupPanel3;
        internal DevComponents.DotNetBar.PanelEx PanelEx6;
        internal DevComponents.DotNetBar.PanelEx PanelEx9;
        /// <summary>
        /// The only option the apply handler reads; when checked, every merge except permissions
        /// gets MF_IGNORETIMESTAMPS added to its flags.
        /// </summary>
        internal DevComponents.DotNetBar.Controls.CheckBoxX chkIgnoreAllTimestamps;
        /// <summary>
        /// Created disabled and hidden, and not read by any code in this form.
        /// </summary>
        internal DevComponents.DotNetBar.Controls.CheckBoxX chkSetMergeTimeAsTimestamp;
        /// <summary>
        /// Created disabled and hidden like the merge-time option; the apply handler never reads
        /// its state.
        /// </summary>
        internal DevComponents.DotNetBar.Controls.CheckBoxX chkSkipEmptySourceAssignments;
        /// <summary>
        /// Dataset tree whose node Tag holds a DatasetsRecord (or null); its SelectionChanged event
        /// drives which target rows may be chosen.
        /// </summary>
        internal DevComponents.AdvTree.AdvTree advApplyActionsets;
        internal DevComponents.AdvTree.NodeConnector NodeConnector1;
        internal DevComponents.DotNetBar.ElementStyle ElementStyle1;
        internal System.Windows.Forms.SplitContainer SplitContainer1;
        internal DevComponents.DotNetBar.PanelEx PanelEx2;
        internal DevComponents.DotNetBar.PanelEx PanelEx3;
        internal System.Windows.Forms.ColumnHeader ColumnHeader7;

        /// <summary>
        /// Standard designer dispose: components are released only on an explicit dispose, and
        /// base.Dispose runs in the finally block even if that throws.
        /// </summary>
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

        /// <summary>
        /// Builds and lays out the controls. Docking depends on the order in which controls are
        /// added to the form: lblItem is docked top first, then the button panel and options panel
        /// at the bottom, and the split panel, added first, takes the remaining space. The designer
        /// captions starting with '%' are replaced with localized texts in SetupControl for the
        /// controls it handles. btnApply is the AcceptButton (Enter) and btnClose, with
        /// DialogResult.Cancel, is the CancelButton (Escape).
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
            {
            this.PanelEx1 = new DevComponents.DotNetBar.PanelEx();
            this.btnApply = new DevComponents.DotNetBar.ButtonX();
            this.btnClose = new DevComponents.DotNetBar.ButtonX();
            this.GroupPanel1 = new DevComponents.DotNetBar.Controls.GroupPanel();
            this.advApplyActionsets = new DevComponents.AdvTree.AdvTree();
            this.NodeConnector1 = new DevComponents.AdvTree.NodeConnector();
            this.ElementStyle1 = new DevComponents.DotNetBar.ElementStyle();
            this.GroupPanel2 = new DevComponents.DotNetBar.Controls.GroupPanel();
            this.lvDatasetPoints = new DevComponents.DotNetBar.Controls.ListViewEx();
            this.ColumnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.ColumnHeader4 = new System.Windows.Forms.ColumnHeader();
            this.ColumnHeader6 = new System.Windows.Forms.ColumnHeader();
            this.ColumnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.ColumnHeader3 = new System.Windows.Forms.ColumnHeader();
            this.ColumnHeader5 = new System.Windows.Forms.ColumnHeader();
            this.lblItem = new DevComponents.DotNetBar.LabelX();
            this.GroupPanel3 = new DevComponents.DotNetBar.Controls.GroupPanel();
            this.PanelEx6 = new DevComponents.DotNetBar.PanelEx();
            this.PanelEx9 = new DevComponents.DotNetBar.PanelEx();
            this.chkSetMergeTimeAsTimestamp = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.chkSkipEmptySourceAssignments = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.chkIgnoreAllTimestamps = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.SplitContainer1 = new System.Windows.Forms.SplitContainer();
            this.PanelEx2 = new DevComponents.DotNetBar.PanelEx();
            this.PanelEx3 = new DevComponents.DotNetBar.PanelEx();
            this.ColumnHeader7 = new System.Windows.Forms.ColumnHeader();
            this.PanelEx1.SuspendLayout();
            this.GroupPanel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)this.advApplyActionsets).BeginInit();
            this.GroupPanel2.SuspendLayout();
            this.GroupPanel3.SuspendLayout();
            this.PanelEx6.SuspendLayout();
            this.PanelEx9.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)this.SplitContainer1).BeginInit();
            this.SplitContainer1.Panel1.SuspendLayout();
            this.SplitContainer1.Panel2.SuspendLayout();
            this.SplitContainer1.SuspendLayout();
            this.PanelEx2.SuspendLayout();
            this.PanelEx3.SuspendLayout();
            this.SuspendLayout();
            //
            // PanelEx1
            //
            this.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx1.Controls.Add(this.btnApply);
            this.PanelEx1.Controls.Add(this.btnClose);
            this.PanelEx1.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.PanelEx1.Location = new System.Drawing.Point(0, 482);
            this.PanelEx1.Margin = new System.Windows.Forms.Padding(2);
            this.PanelEx1.Name = "PanelEx1";
            this.PanelEx1.Size = new System.Drawing.Size(759, 33);
            this.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
            this.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx1.Style.GradientAngle = 90;
            this.PanelEx1.TabIndex = 24;
            //
            // btnApply
            //
            this.btnApply.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnApply.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnApply.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnApply.Location = new System.Drawing.Point(566, 0);
            this.btnApply.Margin = new System.Windows.Forms.Padding(2);
            this.btnApply.Name = "btnApply";
            this.btnApply.Size = new System.Drawing.Size(118, 33);
            this.btnApply.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnApply.TabIndex = 0;
            this.btnApply.Text = "%Datenset anwenden";
            this.btnApply.Click += new System.EventHandler(this.btnApply_Click);
            //
            // btnClose
            //
            this.btnClose.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnClose.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnClose.Location = new System.Drawing.Point(684, 0);
            this.btnClose.Margin = new System.Windows.Forms.Padding(2);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(75, 33);
            this.btnClose.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnClose.TabIndex = 1;
            this.btnClose.Text = "%Abbrechen";
            //
            // GroupPanel1
            //
            this.GroupPanel1.BackColor = System.Drawing.Color.FromArgb(255, 255, 255);
            this.GroupPanel1.CanvasColor = System.Drawing.SystemColors.Control;
            this.GroupPanel1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.GroupPanel1.Controls.Add(this.advApplyActionsets);
            this.GroupPanel1.DisabledBackColor = System.Drawing.Color.Empty;
            this.GroupPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.GroupPanel1.Location = new System.Drawing.Point(0, 0);
            this.GroupPanel1.Margin = new System.Windows.Forms.Padding(5);
            this.GroupPanel1.Name = "GroupPanel1";
            this.GroupPanel1.Size = new System.Drawing.Size(751, 178);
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
            this.GroupPanel1.Text = "%Datensets";
            //
            // advApplyActionsets
            //
            this.advApplyActionsets.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline;
            this.advApplyActionsets.BackColor = System.Drawing.SystemColors.Window;
            this.advApplyActionsets.BackgroundStyle.Class = "TreeBorderKey";
            this.advApplyActionsets.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.advApplyActionsets.Dock = System.Windows.Forms.DockStyle.Fill;
            this.advApplyActionsets.DragDropEnabled = false;
            this.advApplyActionsets.LicenseKey = "YOUR-ADVTREE-LICENSE-KEY";
            this.advApplyActionsets.Location = new System.Drawing.Point(0, 0);
            this.advApplyActionsets.Name = "advApplyActionsets";
            this.advApplyActionsets.NodesConnector = this.NodeConnector1;
            this.advApplyActionsets.NodeStyle = this.ElementStyle1;
            this.advApplyActionsets.PathSeparator = ";";
            this.advApplyActionsets.Size = new System.Drawing.Size(745, 157);
            this.advApplyActionsets.Styles.Add(this.ElementStyle1);
            this.advApplyActionsets.TabIndex = 0;
            this.advApplyActionsets.Text = "AdvTree1";
            this.advApplyActionsets.SelectionChanged += new System.EventHandler(this.advApplyActionsets_SelectionChanged);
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
            // GroupPanel2
            //
            this.GroupPanel2.BackColor = System.Drawing.Color.FromArgb(255, 255, 255);
            this.GroupPanel2.CanvasColor = System.Drawing.SystemColors.Control;
            this.GroupPanel2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.GroupPanel2.Controls.Add(this.lvDatasetPoints);
            this.GroupPanel2.DisabledBackColor = System.Drawing.Color.Empty;
            this.GroupPanel2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.GroupPanel2.Location = new System.Drawing.Point(0, 0);
            this.GroupPanel2.Margin = new System.Windows.Forms.Padding(5);
            this.GroupPanel2.Name = "GroupPanel2";
            this.GroupPanel2.Size = new System.Drawing.Size(751, 203);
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
            this.GroupPanel2.Text = "%Ziel";
            //
            // lvDatasetPoints
            //
            this.lvDatasetPoints.BackColor = System.Drawing.Color.White;
            this.lvDatasetPoints.Border.Class = "ListViewBorder";
            this.lvDatasetPoints.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lvDatasetPoints.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
                this.ColumnHeader1,
                this.ColumnHeader4,
                this.ColumnHeader6,
                this.ColumnHeader2,
                this.ColumnHeader3,
                this.ColumnHeader5,
                this.ColumnHeader7});
            this.lvDatasetPoints.DisabledBackColor = System.Drawing.Color.Empty;
            this.lvDatasetPoints.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lvDatasetPoints.ForeColor = System.Drawing.Color.Black;
            this.lvDatasetPoints.FullRowSelect = true;
            this.lvDatasetPoints.GridLines = true;
            this.lvDatasetPoints.HideSelection = false;
            this.lvDatasetPoints.Location = new System.Drawing.Point(0, 0);
            this.lvDatasetPoints.Margin = new System.Windows.Forms.Padding(5);
            this.lvDatasetPoints.MultiSelect = false;
            this.lvDatasetPoints.Name = "lvDatasetPoints";
            this.lvDatasetPoints.Size = new System.Drawing.Size(745, 182);
            this.lvDatasetPoints.TabIndex = 10;
            this.lvDatasetPoints.UseCompatibleStateImageBehavior = false;
            this.lvDatasetPoints.View = System.Windows.Forms.View.Details;
            this.lvDatasetPoints.SelectedIndexChanged += new System.EventHandler(this.lvDatasetPoints_SelectedIndexChanged);
            //
            // ColumnHeader1
            //
            this.ColumnHeader1.Text = "Datenset";
            this.ColumnHeader1.Width = 150;
            //
            // ColumnHeader4
            //
            this.ColumnHeader4.Text = "Datengruppe";
            this.ColumnHeader4.Width = 240;
            //
            // ColumnHeader6
            //
            this.ColumnHeader6.Text = "Beschreibung";
            this.ColumnHeader6.Width = 131;
            //
            // ColumnHeader2
            //
            this.ColumnHeader2.Text = "Unterklassen";
            //
            // ColumnHeader3
            //
            this.ColumnHeader3.Text = "Variablen";
            //
            // ColumnHeader5
            //
            this.ColumnHeader5.Text = "Werte";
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
            this.lblItem.Size = new System.Drawing.Size(759, 36);
            this.lblItem.TabIndex = 20;
            this.lblItem.Text = "%Anwendung";
            //
            // GroupPanel3
            //
            this.GroupPanel3.BackColor = System.Drawing.Color.FromArgb(255, 255, 255);
            this.GroupPanel3.CanvasColor = System.Drawing.SystemColors.Control;
            this.GroupPanel3.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.GroupPanel3.Controls.Add(this.PanelEx6);
            this.GroupPanel3.DisabledBackColor = System.Drawing.Color.Empty;
            this.GroupPanel3.Dock = System.Windows.Forms.DockStyle.Fill;
            this.GroupPanel3.Location = new System.Drawing.Point(4, 0);
            this.GroupPanel3.Margin = new System.Windows.Forms.Padding(5);
            this.GroupPanel3.Name = "GroupPanel3";
            this.GroupPanel3.Size = new System.Drawing.Size(751, 49);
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
            this.GroupPanel3.Text = "%Optionen";
            //
            // PanelEx6
            //
            this.PanelEx6.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx6.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx6.Controls.Add(this.PanelEx9);
            this.PanelEx6.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx6.Dock = System.Windows.Forms.DockStyle.Fill;
            this.PanelEx6.Location = new System.Drawing.Point(0, 0);
            this.PanelEx6.Margin = new System.Windows.Forms.Padding(5);
            this.PanelEx6.Name = "PanelEx6";
            this.PanelEx6.Size = new System.Drawing.Size(745, 28);
            this.PanelEx6.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx6.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx6.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx6.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx6.Style.GradientAngle = 90;
            this.PanelEx6.TabIndex = 4;
            //
            // PanelEx9
            //
            this.PanelEx9.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx9.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx9.Controls.Add(this.chkSetMergeTimeAsTimestamp);
            this.PanelEx9.Controls.Add(this.chkSkipEmptySourceAssignments);
            this.PanelEx9.Controls.Add(this.chkIgnoreAllTimestamps);
            this.PanelEx9.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx9.Dock = System.Windows.Forms.DockStyle.Fill;
            this.PanelEx9.Location = new System.Drawing.Point(0, 0);
            this.PanelEx9.Margin = new System.Windows.Forms.Padding(5);
            this.PanelEx9.Name = "PanelEx9";
            this.PanelEx9.Padding = new System.Windows.Forms.Padding(5, 0, 0, 0);
            this.PanelEx9.Size = new System.Drawing.Size(745, 28);
            this.PanelEx9.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx9.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx9.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx9.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx9.Style.GradientAngle = 90;
            this.PanelEx9.TabIndex = 3;
            //
            // chkSetMergeTimeAsTimestamp
            //
            this.chkSetMergeTimeAsTimestamp.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkSetMergeTimeAsTimestamp.Enabled = false;
            this.chkSetMergeTimeAsTimestamp.Location = new System.Drawing.Point(459, 6);
            this.chkSetMergeTimeAsTimestamp.Margin = new System.Windows.Forms.Padding(5);
            this.chkSetMergeTimeAsTimestamp.Name = "chkSetMergeTimeAsTimestamp";
            this.chkSetMergeTimeAsTimestamp.Size = new System.Drawing.Size(185, 29);
            this.chkSetMergeTimeAsTimestamp.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkSetMergeTimeAsTimestamp.TabIndex = 2;
            this.chkSetMergeTimeAsTimestamp.Text = "Zeitstempel  auf aktuelle Uhrzeit setzen";
            this.chkSetMergeTimeAsTimestamp.Visible = false;
            //
            // chkSkipEmptySourceAssignments
            //
            this.chkSkipEmptySourceAssignments.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkSkipEmptySourceAssignments.Enabled = false;
            this.chkSkipEmptySourceAssignments.Location = new System.Drawing.Point(259, 6);
            this.chkSkipEmptySourceAssignments.Margin = new System.Windows.Forms.Padding(5);
            this.chkSkipEmptySourceAssignments.Name = "chkSkipEmptySourceAssignments";
            this.chkSkipEmptySourceAssignments.Size = new System.Drawing.Size(190, 29);
            this.chkSkipEmptySourceAssignments.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkSkipEmptySourceAssignments.TabIndex = 1;
            this.chkSkipEmptySourceAssignments.Text = "%Nicht gesetzte Werte der Quelle überspringen";
            this.chkSkipEmptySourceAssignments.Visible = false;
            //
            // chkIgnoreAllTimestamps
            //
            this.chkIgnoreAllTimestamps.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkIgnoreAllTimestamps.Dock = System.Windows.Forms.DockStyle.Top;
            this.chkIgnoreAllTimestamps.Location = new System.Drawing.Point(5, 0);
            this.chkIgnoreAllTimestamps.Margin = new System.Windows.Forms.Padding(5);
            this.chkIgnoreAllTimestamps.Name = "chkIgnoreAllTimestamps";
            this.chkIgnoreAllTimestamps.Size = new System.Drawing.Size(740, 23);
            this.chkIgnoreAllTimestamps.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkIgnoreAllTimestamps.TabIndex = 0;
            this.chkIgnoreAllTimestamps.Text = "%Vorhandene Werte überschreiben";
            //
            // SplitContainer1
            //
            this.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.SplitContainer1.Location = new System.Drawing.Point(4, 4);
            this.SplitContainer1.Name = "SplitContainer1";
            this.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal;
            this.SplitContainer1.Panel1.Controls.Add(this.GroupPanel1);
            this.SplitContainer1.Panel2.Controls.Add(this.GroupPanel2);
            this.SplitContainer1.Size = new System.Drawing.Size(751, 385);
            this.SplitContainer1.SplitterDistance = 178;
            this.SplitContainer1.TabIndex = 38;
            //
            // PanelEx2
            //
            this.PanelEx2.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx2.Controls.Add(this.SplitContainer1);
            this.PanelEx2.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.PanelEx2.Location = new System.Drawing.Point(0, 36);
            this.PanelEx2.Name = "PanelEx2";
            this.PanelEx2.Padding = new System.Windows.Forms.Padding(4);
            this.PanelEx2.Size = new System.Drawing.Size(759, 393);
            this.PanelEx2.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx2.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx2.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx2.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx2.Style.GradientAngle = 90;
            this.PanelEx2.TabIndex = 42;
            //
            // PanelEx3
            //
            this.PanelEx3.CanvasColor = System.Drawing.SystemColors.Control;
            this.PanelEx3.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.PanelEx3.Controls.Add(this.GroupPanel3);
            this.PanelEx3.DisabledBackColor = System.Drawing.Color.Empty;
            this.PanelEx3.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.PanelEx3.Location = new System.Drawing.Point(0, 429);
            this.PanelEx3.Name = "PanelEx3";
            this.PanelEx3.Padding = new System.Windows.Forms.Padding(4, 0, 4, 4);
            this.PanelEx3.Size = new System.Drawing.Size(759, 53);
            this.PanelEx3.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.PanelEx3.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.PanelEx3.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.PanelEx3.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.PanelEx3.Style.GradientAngle = 90;
            this.PanelEx3.TabIndex = 46;
            this.PanelEx3.Text = "PanelEx3";
            //
            // ColumnHeader7
            //
            this.ColumnHeader7.Text = "Zur Wiederholung vorgemerkt";
            //
            // frmApplyDatasetDialog
            //
            this.AcceptButton = this.btnApply;
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size(759, 515);
            this.Controls.Add(this.PanelEx2);
            this.Controls.Add(this.PanelEx3);
            this.Controls.Add(this.PanelEx1);
            this.Controls.Add(this.lblItem);
            this.DoubleBuffered = true;
            this.Margin = new System.Windows.Forms.Padding(5);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(775, 554);
            this.Name = "frmApplyDatasetDialog";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "frmImportDataset";
            this.PanelEx1.ResumeLayout(false);
            this.GroupPanel1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)this.advApplyActionsets).EndInit();
            this.GroupPanel2.ResumeLayout(false);
            this.GroupPanel3.ResumeLayout(false);
            this.PanelEx6.ResumeLayout(false);
            this.PanelEx9.ResumeLayout(false);
            this.SplitContainer1.Panel1.ResumeLayout(false);
            this.SplitContainer1.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)this.SplitContainer1).EndInit();
            this.SplitContainer1.ResumeLayout(false);
            this.PanelEx2.ResumeLayout(false);
            this.PanelEx3.ResumeLayout(false);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmApplyActionsetDialog_FormClosing);
            this.Shown += new System.EventHandler(this.frmApplyValueActionSetDialog_Shown);
            this.ResumeLayout(false);
            }

        #endregion

        #region Eigene Variablen

        /// <summary>
        /// Assessment data that merges write into; FillListview reads its ClasstreeHandler, so the
        /// caller must set it before ShowImportDialog.
        /// </summary>
        internal AuditHandler.Container AssessmentContainer;
        /// <summary>
        /// Path of the zip archive that btnApply_Click opens after every merge to append the merge
        /// and CSV history logs.
        /// </summary>
        internal string FQLocalWorkingCopyHistoryFile;
        /// <summary>
        /// Set to true once a merge has run and its result dialog has been closed, so the caller
        /// can tell that the assessment changed.
        /// </summary>
        public bool ActionsetWasApplied;
        /// <summary>
        /// Set to true when the assessment can no longer be read at apply time; the dialog then
        /// closes with Cancel.
        /// </summary>
        public bool AssessmentDeleted;
        private AMEngine.Engine moAMEngine = null;
        private auditDAO.Records.AssessmentsRecord moAR = null;
        private frmMain moFrmMain = null;
        /// <summary>
        /// Backing field for moTreeActionsetCtl; it is created in ShowImportDialog and used by the
        /// apply handler and on closing.
        /// </summary>
        private TreeDatasetController _moTreeActionsetCtl;
        private TreeDatasetController moTreeActionsetCtl
            {
            // MethodImplOptions.Synchronized on an instance accessor locks the form instance for
            // the duration of each get and set.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
                {
                return _moTreeActionsetCtl;
                }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
                {
                _moTreeActionsetCtl = value;
                }
            }
        /// <summary>
        /// Names of list rows that the selected dataset may be applied to, split from the dataset's
        /// target flag; null until a tree node has been selected, which makes every non-root row
        /// greyed out.
        /// </summary>
        private string[] msSplitAllowedNames = null;
        /// <summary>
        /// Mode marker set by the tree selection: "GroupOrNothing" for a group or empty node,
        /// "noValueDataset" for datasets that target only the root element, otherwise the raw
        /// target flag string.
        /// </summary>
        private string msDSname = "";
        /// <summary>
        /// Name of the history log entry inside the zip; SetupControl copies it into the static
        /// history writer, so it must be set before ShowImportDialog.
        /// </summary>
        internal string HistoryLogNameInZip = "";
        private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Users by ID, filled once in SetupControl and handed to shared helper code.
        /// </summary>
        private readonly Dictionary<Guid, auditDAO.Records.UsersRecord> mDictUsers = new Dictionary<Guid, auditDAO.Records.UsersRecord>();
        private readonly Dictionary<Guid, auditDAO.Records.UsergroupsRecord> mDictUsergroups = new Dictionary<Guid, auditDAO.Records.UsergroupsRecord>();
        /// <summary>
        /// Maps each user group ID to the IDs of its member users; every group gets an entry, even
        /// when it has no members.
        /// </summary>
        private readonly Dictionary<Guid, List<Guid>> mDictUsergroupUser = new Dictionary<Guid, List<Guid>>();
        #endregion

        #region Eigene Funktionen

        /// <summary>
        /// Localizes captions, loads icons and check box images, and starts with the apply button
        /// disabled. It then loads all users, user groups and group memberships from the engine
        /// into the three dictionaries. Needs moAMEngine and moAR to be set first. Because
        /// Dictionary.Add throws on an existing key, it can run only once per form instance, and a
        /// duplicate ID in the engine data would raise an ArgumentException.
        /// </summary>
        private void SetupControl()
            {
            RenviVik.Logging.TraceEnterMethods(this);
            Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application", PritaNex.IconHandler.ImageSizes.Size16x16);
            Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + PritaNex.Handler.LanguageHandler.AllText.Labels.T_ApplyDataset;
            GroupPanel1.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Datasets;
            GroupPanel2.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_AvailableTargets;
            GroupPanel3.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Options;
            lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage("assessment_import_dataset", PritaNex.IconHandler.ImageSizes.Size32x32);
            lblItem.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_ActionsetApplyTo + " " + PritaNex.Handler.LanguageHandler.AllText.Labels.T_Assessment + " '" + moAR.Name + "'";
            btnApply.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_ApplyDataset;
            btnClose.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Close;
            lvDatasetPoints.SmallImageList = moAMEngine.AppHandler.IconHandler.get_ImageList(PritaNex.IconHandler.ImageSizes.Size16x16);
            btnApply.Enabled = false;
            chkIgnoreAllTimestamps.CheckBoxImageUnChecked = moAMEngine.AppHandler.IconHandler.GetImage("checkbox_off", PritaNex.IconHandler.ImageSizes.Size16x16);
            chkIgnoreAllTimestamps.CheckBoxImageChecked = moAMEngine.AppHandler.IconHandler.GetImage("checkbox_on", PritaNex.IconHandler.ImageSizes.Size16x16);
            chkIgnoreAllTimestamps.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_ReplaceExcistingValues;
            chkSkipEmptySourceAssignments.CheckBoxImageUnChecked = moAMEngine.AppHandler.IconHandler.GetImage("checkbox_off", PritaNex.IconHandler.ImageSizes.Size16x16);
            chkSkipEmptySourceAssignments.CheckBoxImageChecked = moAMEngine.AppHandler.IconHandler.GetImage("checkbox_on", PritaNex.IconHandler.ImageSizes.Size16x16);
            chkSkipEmptySourceAssignments.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_IgnoreUnsetValues;
            chkSetMergeTimeAsTimestamp.CheckBoxImageUnChecked = moAMEngine.AppHandler.IconHandler.GetImage("checkbox_off", PritaNex.IconHandler.ImageSizes.Size16x16);
            chkSetMergeTimeAsTimestamp.CheckBoxImageChecked = moAMEngine.AppHandler.IconHandler.GetImage("checkbox_on", PritaNex.IconHandler.ImageSizes.Size16x16);
            // Keyed by record ID; a second record with the same ID would stop setup with an
            // exception.
            foreach (var loUserRec in moAMEngine.DAOReadAllUsers())
                {
                mDictUsers.Add(loUserRec.ID, loUserRec);
                }
            foreach (var loUsergroupRec in moAMEngine.DAOReadAllUsergroups())
                {
                mDictUsergroups.Add(loUsergroupRec.ID, loUsergroupRec);
                // The member list is created before the members are read, so a group with no
                // members still maps to an empty list rather than being missing.
                mDictUsergroupUser.Add(loUsergroupRec.ID, new List<Guid>());
                foreach (var loUsergroupUsersRec in moAMEngine.DAOReadUsergroupUsers(loUsergroupRec.ID))
                    {
                    mDictUsergroupUser[loUsergroupRec.ID].Add(loUsergroupUsersRec.idUser);
                    }
                }
            // These are static members, so the dictionaries and the history log name are shared
            // process-wide and replaced by whichever dialog ran SetupControl last.
            AMEngine.Helper.ContainerFunctions.DictUsers = mDictUsers;
            AMEngine.Helper.ContainerFunctions.DictUsergroups = mDictUsergroups;
            AMEngine.Helper.ContainerFunctions.HistoryWriter.Merge.HistoryLogNameInZip = HistoryLogNameInZip;
            AMEngine.Helper.ContainerFunctions.Calculations.DictUsergroupUsers = mDictUsergroupUser;
            RenviVik.Logging.TraceLeaveMethods(this);
            }

        /// <summary>
        /// Rebuilds the target list from the merge points of the container's class tree. The point
        /// with an empty name is shown under the localized root-element label, which is the text
        /// RefreshListView and the apply handler later compare against. The subitem order here
        /// fixes the column indexes the apply handler updates: 5 is the assigned count and 6 the
        /// repetition count.
        /// </summary>
        private void FillListview()
            {
            RenviVik.Logging.TraceEnterMethods(this);
            lvDatasetPoints.Items.Clear();
            foreach (ValuesSeriesMergePoint point in ValuesSeries.GetValueSetPoints(AssessmentContainer.ClasstreeHandler))
                {
                var item = new ListViewItem(point.Name);
                // An empty point name marks the root; the localized label replaces it so the row
                // has a visible name.
                if (string.IsNullOrEmpty(point.Name))
                    {
                    item.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement;
                    }
                // The apply handler reads the merge point back from Tag to get the node key where
                // a partial merge starts.
                item.Tag = point;
                item.ImageKey = "variable";
                item.ToolTipText = point.ClassDescription;
                item.SubItems.Add(point.ClassPath);
                item.SubItems.Add(point.ClassDescription);
                item.SubItems.Add(point.SubclassCounter.ToString());
                item.SubItems.Add(point.VariableCounter.ToString());
                item.SubItems.Add(point.AssignedCounter.ToString());
                item.SubItems.Add(point.RepetitionAnswersCounter.ToString());
                lvDatasetPoints.Items.Add(item);
                }
            RenviVik.Logging.TraceLeaveMethods(this);
            }

        /// <summary>
        /// Recolours and reselects every target row for the current tree selection and returns
        /// whether any row was selected, which the caller uses to enable the apply button. Each row
        /// is first reset to black on white and deselected. For "GroupOrNothing" every row is
        /// greyed out. The root row is selected only in "noValueDataset" mode and greyed out
        /// otherwise. Any other row is greyed out unless its text is in msSplitAllowedNames, and
        /// only the first allowed row is selected. Example: a target flag "A;B" with rows Root, A,
        /// C, B leaves Root and C grey, keeps B black and selects A.
        /// </summary>
        private bool RefreshListView()
            {
            RenviVik.Logging.TraceEnterMethods(this);
            // Result for the caller: true only when a row ends up selected.
            bool lbEnabled = false;
            lvDatasetPoints.Enabled = true;
            // Ensures that only the first allowed row is selected, even when several rows match
            // the target names.
            bool lbFirstSelected = false;

            // Changing Selected on a row raises SelectedIndexChanged, so the list handler runs
            // while this loop is running; the caller then overwrites btnApply.Enabled with this
            // method's result.
            foreach (ListViewItem aListItem in lvDatasetPoints.Items)
                {
                aListItem.ForeColor = Color.Black;
                aListItem.BackColor = Color.White;
                aListItem.Selected = false;
                foreach (ListViewItem.ListViewSubItem aListSubItem in aListItem.SubItems)
                    {
                    aListSubItem.ForeColor = Color.Black;
                    aListSubItem.BackColor = Color.White;
                    }

                // A group node or an empty node allows no target at all, so every row is greyed
                // out and skipped.
                if (msDSname == "GroupOrNothing")
                    {
                    aListItem.ForeColor = Color.LightGray;
                    foreach (ListViewItem.ListViewSubItem aListSubItem in aListItem.SubItems)
                        {
                        aListSubItem.ForeColor = Color.LightGray;
                        }
                    continue;
                    }
                // The root row is compared by its localized label, as set in FillListview; a null
                // label counts as an empty string on both sides.
                if ((aListItem.Text ?? "") == (PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement ?? ""))
                    {
                    // Datasets that are not plain value datasets, or that have no target flag, can
                    // be applied only to the root element.
                    if (msDSname == "noValueDataset")
                        {
                        aListItem.Selected = true;
                        lbEnabled = true;
                        }
                    else
                        {
                        aListItem.ForeColor = Color.LightGray;
                        foreach (ListViewItem.ListViewSubItem aListSubItem in aListItem.SubItems)
                            {
                            aListSubItem.ForeColor = Color.LightGray;
                            }
                        }
                    }
                else if (!(msSplitAllowedNames != null && msSplitAllowedNames.Contains(aListItem.Text)))
                    {
                    // Rows whose text is not one of the target names are greyed out; with
                    // msSplitAllowedNames still null this applies to every non-root row.
                    aListItem.ForeColor = Color.LightGray;
                    foreach (ListViewItem.ListViewSubItem aListSubItem in aListItem.SubItems)
                        {
                        aListSubItem.ForeColor = Color.LightGray;
                        }
                    continue;
                    }
                else if (!lbFirstSelected)
                    {
                    // The first allowed row is selected; because the list has MultiSelect off,
                    // this also becomes the single selection the apply handler reads.
                    aListItem.Selected = true;
                    lbFirstSelected = true;
                    lbEnabled = true;
                    }
                }

            RenviVik.Logging.TraceLeaveMethods(this);
            // False means no row was selected, and the apply button stays disabled.
            return lbEnabled;
            }

        /// <summary>
        /// Entry point used by the caller: stores engine, assessment record and main form, restores
        /// the saved form layout, and fills the list and dataset tree. It then runs SetupControl
        /// and restores the list column widths before showing the form modally over poFrmParent.
        /// The progress display is opened with three steps, matching the three NextProgressStep
        /// calls. Returns the dialog result, which is Cancel when the close button or Escape is
        /// used.
        /// </summary>
        public DialogResult ShowImportDialog(AMEngine.Engine poAMEngine, auditDAO.Records.AssessmentsRecord poAssessment,
            frmAssessmentCUDialog poFrmParent, frmMain poFrmMain)
            {
            RenviVik.Logging.TraceEnterMethods(this);
            PritaNex.LanguageHandler.C_AllText.C_AllMessages.C_Informations lcLabels = PritaNex.Handler.LanguageHandler.AllText.Messages.Informations;
            PritaNex.Handler.ShowProgress(lcLabels.T_PrepareUC + "...", "", true, 3, this);
            moAMEngine = poAMEngine;
            moAR = poAssessment;
            moFrmMain = poFrmMain;
            Cursor.Current = Cursors.WaitCursor;
            // Restores saved form settings before the content is loaded, so the list and tree are
            // built in the restored size.
            moAMEngine.AppHandler.DynamicSettings.RestoreFormSettings(this);
            PritaNex.Handler.NextProgressStep(lcLabels.T_GetDatasetPoints + "...");
            // Needs AssessmentContainer already set by the caller; otherwise reading its
            // ClasstreeHandler fails here.
            FillListview();
            PritaNex.Handler.NextProgressStep(lcLabels.T_GetDatasets + "...");
            // The controller is bound to the tree control here; the apply handler and FormClosing
            // use it later, so it must exist before the form is shown.
            moTreeActionsetCtl = new TreeDatasetController(moAMEngine, advApplyActionsets, poFrmMain);
            moTreeActionsetCtl.RestoreTreeColSizes();
            // Runs after the tree controller is created, so the apply button ends up disabled
            // until a selection handler enables it.
            SetupControl();
            // Column widths are restored after the list has its columns; see RestoreColSizes for
            // the settings keys.
            RestoreColSizes();
            PritaNex.Handler.NextProgressStep(lcLabels.T_GetDatasets + "...");
            // Pauses the UI thread for 500 ms before the progress display is closed.
            System.Threading.Thread.Sleep(500);
            PritaNex.Handler.CloseProgress();
            Cursor.Current = Cursors.Default;
            RenviVik.Logging.TraceLeaveMethods(this);
            // Blocks until the dialog closes; the form's own fields, such as ActionsetWasApplied,
            // can be read afterwards.
            return ShowDialog(poFrmParent);
            }

        #endregion

        #region ButtonClicks

        /// <summary>
        /// Applies the dataset selected in the tree and does nothing when there is no active
        /// record. It first re-reads the assessment and cancels the dialog if it is gone. Next it
        /// branches on the dataset type, and each branch downloads the file to the temp folder,
        /// deserializes it, merges it with type-specific flags and appends a merge log and a CSV
        /// log to the history zip. Last it shows the merge text log, sets ActionsetWasApplied and
        /// refreshes the counters of the selected target row. Exceptions are logged and shown, and
        /// the finally block always closes the progress display and resets the cursor.
        /// </summary>
        private void btnApply_Click(object sender, EventArgs e)
            {
            RenviVik.Logging.TraceEnterMethods(this);
            if (moTreeActionsetCtl.GetActiveRecord() != null)
                {
                try
                    {
                // The assessment is read again by ID so that an assessment archived or deleted
                // since the dialog opened is caught before any data is merged.
                auditDAO.Records.AssessmentsRecord loAssessmentRec = moAMEngine.DAOReadAssessmentById(moAR.ID);
                // A null record means the assessment no longer exists; the user is told,
                // AssessmentDeleted is set and the dialog closes with Cancel without merging.
                if (loAssessmentRec is null)
                    {
                    string lsMessage = string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_AssessmentIsArchivedOrDeleted, moAR.Name);
                    moFrmMain.InfoMsgDialog(this, lsMessage);
                    AssessmentDeleted = true;
                    DialogResult = DialogResult.Cancel;
                    return;
                    }
                // Filled by whichever merge branch runs; the result dialog below builds its text
                // from it.
                AuditData.Merge.MergeResult moResults = null;
                
                string lsFileFunction = string.Empty;
                // All downloaded dataset files are staged in the application temp folder, under
                // the dataset ID plus the type's file extension.
                string lsStagingFolder = moAMEngine.AppHandler.SystemSettings.ResolvedApplicationTempDir;
                string lsFQPath = "";
                PritaNex.LanguageHandler.C_AllText lcLabels = PritaNex.Handler.LanguageHandler.AllText;
                // The dataset type decides the target, the merge call and the flags. Values and
                // actions merge partially from the selected list row. Notes, adaption nodes,
                // references, adaption flags and predicted efforts merge into the whole container.
                // Permissions merge with flags 0.
                switch (moTreeActionsetCtl.GetActiveRecord().Type)
                    {
                    // Value and action datasets share one path; without a selected target row this
                    // branch does nothing but break.
                    case (int)AuditData.DatasetTypeEnum.DS_VALUES:
                    case (int)AuditData.DatasetTypeEnum.DS_ACTIONS:
                        if (lvDatasetPoints.SelectedItems.Count > 0)
                            {
                            Cursor.Current = Cursors.WaitCursor;
                            PritaNex.Handler.ShowProgress(lcLabels.Labels.T_ApplyDataset, "", true, 3, this);
                            // The progress text names the root label for the root row, or
                            // otherwise the class path from column 1.
                            if ((lvDatasetPoints.SelectedItems[0].Text ?? "") == (lcLabels.Labels.T_RootElement ?? ""))
                                {
                                lsFileFunction = string.Format(lcLabels.Messages.Informations.T1_ApplyDatasetTo + "...", lvDatasetPoints.SelectedItems[0].Text);
                                }
                            else
                                {
                                lsFileFunction = string.Format(lcLabels.Messages.Informations.T1_ApplyDatasetToDataGroup + "...", lvDatasetPoints.SelectedItems[0].SubItems[1].Text);
                                }
                            PritaNex.Handler.NextProgressStep(lsFileFunction);
                            int liMergeFlags = 0;

                            // Values and actions merge with follow-up dispatch, data override,
                            // synchronize and history flags. With the option checked,
                            // IGNORETIMESTAMPS is added too; this is the check box labelled for
                            // replacing existing values.
                            liMergeFlags = (int)AuditData.Merge.MergeFlag.MF_DISPATCHFOLLOWUPS;
                            liMergeFlags = liMergeFlags | (int)AuditData.Merge.MergeFlag.MF_OVERRIDEDATA;
                            liMergeFlags = liMergeFlags | (int)AuditData.Merge.MergeFlag.MF_SYNCHRONIZE;
                            liMergeFlags = liMergeFlags | (int)AuditData.Merge.MergeFlag.MF_HISTORIZEDATA;
                            if (chkIgnoreAllTimestamps.Checked)
                                {
                                liMergeFlags =liMergeFlags | (int)AuditData.Merge.MergeFlag.MF_IGNORETIMESTAMPS;
                                }

                            // The merge point stored in FillListview supplies the class node key
                            // where the partial merge starts.
                            ValuesSeriesMergePoint loPoint = (ValuesSeriesMergePoint)lvDatasetPoints.SelectedItems[0].Tag;

                            // Example: dataset ID X with value-set extension E is staged as
                            // <temp>/X.E; the file is deleted first so the download writes a fresh
                            // copy.
                            lsFQPath = Path.Combine(lsStagingFolder, moTreeActionsetCtl.GetActiveRecord().ID + "." + moAMEngine.AppHandler.BrandingSettings.ValueSetFileExtension);
                            File.Delete(lsFQPath);
                            moAMEngine.DownloadDatasetFile(moTreeActionsetCtl.GetActiveRecord().ID, lsFQPath);

                            // The whole file is read as text and turned into a ValuesSeries by
                            // StringToObject; a null result stops the apply with an exception that
                            // names the dataset.
                            StreamReader loReader = new StreamReader(lsFQPath);
                            string lsActionsetString = loReader.ReadToEnd();
                            loReader.Dispose();
                            ValuesSeries loDS = (ValuesSeries)AMEngine.Helper.StringFunctions.StringToObject(lsActionsetString, typeof(ValuesSeries));
                            if (loDS == null)
                                {
                                throw new Exception(string.Format("Das Werte-Datenset '{0}' konnte nicht geladen werden", moTreeActionsetCtl.GetActiveRecord().Name));
                                }
                            // The target node is looked up in the current class tree by key; a
                            // missing node raises an exception rather than merging elsewhere.
                            AuditData.TreeNodes.BaseNode loStartNode = AssessmentContainer.ClasstreeHandler.RootNode.FindNodeByKey(loPoint.ClassNodeKey);
                            if (loStartNode is null)
                                {
                                throw new Exception(string.Format("Zielpunkt mit der ID '{0}' nicht in der Prüfung '{1}' gefunden", loPoint.ClassNodeKey.ToString(), moAR.Name));
                                }
                             // Merges only below the chosen node, which is cast to a branch node;
                             // the current Windows user is passed to the merge.
                             moResults = loDS.MergePartial(AssessmentContainer.ClasstreeHandler, moAMEngine.CurrentWinUser, (AuditData.TreeNodes.Branches.BaseBranchNode)loStartNode, liMergeFlags);
                                // 'Write History directely in Zip
                            using (ZipFile loZipHistoryWriter = dorvitec.SharpZip.LoadFile(FQLocalWorkingCopyHistoryFile, "", UseZip64.On))
                                {
                                // Both history writers append to the same open zip: first the
                                // merge log named after the dataset, then the CSV log.
                                AMEngine.Helper.ContainerFunctions.HistoryWriter.Merge.WriteValuesLog(loZipHistoryWriter, moResults, loDS.Name, moAMEngine.CurrentWinUser);
                                AMEngine.Helper.ContainerFunctions.HistoryWriter.CSV.WriteValuesLog(loZipHistoryWriter, moResults, null, moAMEngine.CurrentWinUser);
                                loZipHistoryWriter.Close();
                                }
                            }
                        break;
                    // Notes use override, synchronize and history flags without follow-up
                    // dispatch, and they merge into the data store, class tree, document tree and
                    // dialog tree together.
                    case (int)AuditData.DatasetTypeEnum.DS_NOTES:
                        Cursor.Current = Cursors.WaitCursor;
                            PritaNex.Handler.ShowProgress(lcLabels.Labels.T_ApplyDataset, "", true, 3, this);
                            lsFileFunction = string.Format(lcLabels.Messages.Informations.T1_ApplyDatasetTo, lcLabels.Labels.T_Notes + "...");
                            PritaNex.Handler.NextProgressStep(lsFileFunction);
                            int liMergeFlagsGw = 0;
                            liMergeFlagsGw = (int)AuditData.Merge.MergeFlag.MF_OVERRIDEDATA;
                            liMergeFlagsGw = liMergeFlagsGw | (int)AuditData.Merge.MergeFlag.MF_SYNCHRONIZE;
                            liMergeFlagsGw = liMergeFlagsGw | (int)AuditData.Merge.MergeFlag.MF_HISTORIZEDATA;
                            if (chkIgnoreAllTimestamps.Checked)
                                {
                                liMergeFlagsGw = liMergeFlagsGw | (int)AuditData.Merge.MergeFlag.MF_IGNORETIMESTAMPS;
                                }
                            lsFQPath = Path.Combine(lsStagingFolder, moTreeActionsetCtl.GetActiveRecord().ID + "." + moAMEngine.AppHandler.BrandingSettings.NoteSetFileExtension);
                            File.Delete(lsFQPath);
                            moAMEngine.DownloadDatasetFile(moTreeActionsetCtl.GetActiveRecord().ID, lsFQPath);
                            StreamReader loReader1 = new StreamReader(lsFQPath);
                            string lsActionsetString1 = loReader1.ReadToEnd();
                            loReader1.Dispose();
                            NotesSeries loDatasetNotes = (NotesSeries)AMEngine.Helper.StringFunctions.StringToObject(lsActionsetString1, typeof(NotesSeries));
                            if (loDatasetNotes == null)
                                {
                            throw new Exception(string.Format("Das Notizen-Datenset '{0}' konnte nicht geladen werden", moTreeActionsetCtl.GetActiveRecord().Name));
                            }
                            moResults = loDatasetNotes.Merge(AssessmentContainer.DatastoreHandler, AssessmentContainer.ClasstreeHandler, AssessmentContainer.DocumentTreeHandler, AssessmentContainer.DialogTreeHandler, moAMEngine.CurrentWinUser, liMergeFlagsGw);
                        // Same history pattern as the value branch, using the notes log writers.
                        using (ZipFile loZipHistoryWriter = dorvitec.SharpZip.LoadFile(FQLocalWorkingCopyHistoryFile, "", UseZip64.On))
                            {
                            AMEngine.Helper.ContainerFunctions.HistoryWriter.Merge.WriteNotesLog(loZipHistoryWriter, moResults, loDatasetNotes.Name, moAMEngine.CurrentWinUser);
                            AMEngine.Helper.ContainerFunctions.HistoryWriter.CSV.WriteNotesLog(loZipHistoryWriter, moResults, null, moAMEngine.CurrentWinUser);
                            loZipHistoryWriter.Close();
                            }
                        break;
                    // Adaption nodes merge with only the history flag, plus IGNORETIMESTAMPS when
                    // the option is checked; no override or synchronize.
                    case (int)AuditData.DatasetTypeEnum.DS_ADAPTIONNODES:
                        Cursor.Current = Cursors.WaitCursor;
                            PritaNex.Handler.ShowProgress(lcLabels.Labels.T_ApplyDataset, "", true, 3, this);
                            lsFileFunction = string.Format(lcLabels.Messages.Informations.T1_ApplyDatasetTo, lcLabels.Labels.T_AdaptionNodes + "...");
                            PritaNex.Handler.NextProgressStep(lsFileFunction);
                            int liMergeFlagsPk = 0;
                            liMergeFlagsPk = liMergeFlagsPk | (int)AuditData.Merge.MergeFlag.MF_HISTORIZEDATA;
                            if (chkIgnoreAllTimestamps.Checked)
                                {
                                liMergeFlagsPk = liMergeFlagsPk | (int)AuditData.Merge.MergeFlag.MF_IGNORETIMESTAMPS;
                                }
                            lsFQPath = Path.Combine(lsStagingFolder, moTreeActionsetCtl.GetActiveRecord().ID + "." + moAMEngine.AppHandler.BrandingSettings.AdaptionNodeSetFileExtension);
                            File.Delete(lsFQPath);
                            moAMEngine.DownloadDatasetFile(moTreeActionsetCtl.GetActiveRecord().ID, lsFQPath);
                            StreamReader loReader2 = new StreamReader(lsFQPath);
                            string lsActionsetString2 = loReader2.ReadToEnd();
                            loReader2.Dispose();
                            AdaptionNodeSeries loDatasetAdaptionNodes = (AdaptionNodeSeries)AMEngine.Helper.StringFunctions.StringToObject(lsActionsetString2, typeof(AdaptionNodeSeries));
                            if (loDatasetAdaptionNodes == null)
                                {
                    throw new Exception(string.Format("Das Abschnitte-Datenset '{0}' konnte nicht geladen werden", moTreeActionsetCtl.GetActiveRecord().Name));
                    }
                            moResults = loDatasetAdaptionNodes.Merge(AssessmentContainer.DatastoreHandler, AssessmentContainer.ClasstreeHandler, AssessmentContainer.DocumentTreeHandler, AssessmentContainer.DialogTreeHandler, moAMEngine.CurrentWinUser, liMergeFlagsPk);
                        using (ZipFile loZipHistoryWriter = dorvitec.SharpZip.LoadFile(FQLocalWorkingCopyHistoryFile, "", UseZip64.On))
                            {
                            AMEngine.Helper.ContainerFunctions.HistoryWriter.Merge.WriteAdaptionNodesLog(loZipHistoryWriter, moResults, loDatasetAdaptionNodes.Name, moAMEngine.CurrentWinUser);
                            AMEngine.Helper.ContainerFunctions.HistoryWriter.CSV.WriteAdaptionNodesLog(loZipHistoryWriter, moResults, null);
                            loZipHistoryWriter.Close();
                            }
                        break;
                    // References use the same flag set as notes: override, synchronize, history
                    // and, if checked, ignore timestamps.
                    case (int)AuditData.DatasetTypeEnum.DS_REFERENCES:
                        Cursor.Current = Cursors.WaitCursor;
                            PritaNex.Handler.ShowProgress(lcLabels.Labels.T_ApplyDataset, "", true, 3, this);
                            lsFileFunction = string.Format(lcLabels.Messages.Informations.T1_ApplyDatasetTo, lcLabels.Labels.T_ExternalReferences + "...");
                            PritaNex.Handler.NextProgressStep(lsFileFunction);
                            int liMergeFlagsGd = 0;
                            liMergeFlagsGd = (int)AuditData.Merge.MergeFlag.MF_OVERRIDEDATA;
                            liMergeFlagsGd = liMergeFlagsGd | (int)AuditData.Merge.MergeFlag.MF_SYNCHRONIZE;
                            liMergeFlagsGd = liMergeFlagsGd | (int)AuditData.Merge.MergeFlag.MF_HISTORIZEDATA;
                            if (chkIgnoreAllTimestamps.Checked)
                                {
                                liMergeFlagsGd = liMergeFlagsGd | (int)AuditData.Merge.MergeFlag.MF_IGNORETIMESTAMPS;
                                }
                            lsFQPath = Path.Combine(lsStagingFolder, moTreeActionsetCtl.GetActiveRecord().ID + "." + moAMEngine.AppHandler.BrandingSettings.ReferenceSetFileExtension);
                            File.Delete(lsFQPath);
                            moAMEngine.DownloadDatasetFile(moTreeActionsetCtl.GetActiveRecord().ID, lsFQPath);
                            StreamReader loReader3 = new StreamReader(lsFQPath);
                            string lsActionsetString3 = loReader3.ReadToEnd();
                            loReader3.Dispose();
                            ExternalReferencesSeries loDatasetReferences = (ExternalReferencesSeries)AMEngine.Helper.StringFunctions.StringToObject(lsActionsetString3, typeof(ExternalReferencesSeries));
                            if (loDatasetReferences == null)
                                {
                            throw new Exception(string.Format("Das Referenzen-Datenset '{0}' konnte nicht geladen werden", moTreeActionsetCtl.GetActiveRecord().Name));
                            }
                            moResults = loDatasetReferences.Merge(AssessmentContainer.DatastoreHandler, AssessmentContainer.ClasstreeHandler, AssessmentContainer.DocumentTreeHandler, AssessmentContainer.DialogTreeHandler, moAMEngine.CurrentWinUser, liMergeFlagsGd);
                        using (ZipFile loZipHistoryWriter = dorvitec.SharpZip.LoadFile(FQLocalWorkingCopyHistoryFile, "", UseZip64.On))
                            {
                            AMEngine.Helper.ContainerFunctions.HistoryWriter.Merge.WriteExternalReferencesLog(loZipHistoryWriter, moResults, loDatasetReferences.Name, moAMEngine.CurrentWinUser);
                            AMEngine.Helper.ContainerFunctions.HistoryWriter.CSV.WriteExternalReferencesLog(loZipHistoryWriter, moResults, null, moAMEngine.CurrentWinUser);
                            loZipHistoryWriter.Close();
                            }
                        break;
                    // Permissions ignore the options check box: no merge flags are built and Merge
                    // receives 0.
                    case (int)AuditData.DatasetTypeEnum.DS_PERMISSIONS:
                        Cursor.Current = Cursors.WaitCursor;
                            PritaNex.Handler.ShowProgress(lcLabels.Labels.T_ApplyDataset, "", true, 3, this);
                            lsFileFunction = string.Format(lcLabels.Messages.Informations.T1_ApplyDatasetTo, lcLabels.Labels.T_Permissions + "...");
                            PritaNex.Handler.NextProgressStep(lsFileFunction);
                            lsFQPath = Path.Combine(lsStagingFolder, moTreeActionsetCtl.GetActiveRecord().ID + "." + moAMEngine.AppHandler.BrandingSettings.PermissionSetFileExtension);
                            File.Delete(lsFQPath);
                            moAMEngine.DownloadDatasetFile(moTreeActionsetCtl.GetActiveRecord().ID, lsFQPath);
                            StreamReader loReader4 = new StreamReader(lsFQPath);
                            string lsActionsetString4 = loReader4.ReadToEnd();
                            loReader4.Dispose();
                            PermissionsSeries loDatasetPermissions = (PermissionsSeries)AMEngine.Helper.StringFunctions.StringToObject(lsActionsetString4, typeof(PermissionsSeries));
                            if (loDatasetPermissions == null)
                                {
                    throw new Exception(string.Format("Das Berechtigungs-Datenset '{0}' konnte nicht geladen werden", moTreeActionsetCtl.GetActiveRecord().Name));
                    }

                            // Runs before the merge and passes in both the permission dataset and
                            // the assessment container.
                            AMEngine.Helper.ContainerFunctions.HistoryWriter.RemoveNonExistingLegitimatedIDs(loDatasetPermissions, AssessmentContainer);
                            // Merges against the class tree only, with the current Windows user
                            // and merge flags 0.
                            moResults = loDatasetPermissions.Merge(AssessmentContainer.ClasstreeHandler, moAMEngine.CurrentWinUser, 0);
                            // Runs after the merge, with the container's template record and class
                            // tree.
                            loDatasetPermissions.FillAll(AssessmentContainer.TemplateRecord, AssessmentContainer.ClasstreeHandler);
                            // Permission counters are calculated from the container, the
                            // permission dataset, the assessment record and the users read for
                            // this assessment.
                            AMEngine.Helper.ContainerFunctions.Calculations.PermissionCounters(AssessmentContainer, loDatasetPermissions,
                                moAR, moAMEngine, moAMEngine.DAOReadAssessmentUsers(moAR.ID));
                            // 'Dateschreiber öffnen
                        using (ZipFile loZipHistoryWriter = dorvitec.SharpZip.LoadFile(FQLocalWorkingCopyHistoryFile, "", UseZip64.On))
                            {
                            AMEngine.Helper.ContainerFunctions.HistoryWriter.Merge.WritePermissionsLog(loZipHistoryWriter, moResults, loDatasetPermissions.Name, moAMEngine.CurrentWinUser);
                            AMEngine.Helper.ContainerFunctions.HistoryWriter.CSV.WritePermissionsLog(loZipHistoryWriter, moResults);
                            loZipHistoryWriter.Close();
                            }
                        break;
                    // Adaption flags use only the history flag, plus IGNORETIMESTAMPS when the
                    // option is checked.
                    case (int)AuditData.DatasetTypeEnum.DS_ADAPTIONFLAGS:
                        Cursor.Current = Cursors.WaitCursor;
                            PritaNex.Handler.ShowProgress(lcLabels.Labels.T_ApplyDataset, "", true, 3, this);
                            lsFileFunction = string.Format(lcLabels.Messages.Informations.T1_ApplyDatasetTo, lcLabels.Labels.T_AdaptionFlags + "...");
                            PritaNex.Handler.NextProgressStep(lsFileFunction);
                            int liMergeFlagsEs = 0;
                            liMergeFlagsEs = liMergeFlagsEs | (int)AuditData.Merge.MergeFlag.MF_HISTORIZEDATA;
                            if (chkIgnoreAllTimestamps.Checked)
                                {
                                liMergeFlagsEs = liMergeFlagsEs | (int)AuditData.Merge.MergeFlag.MF_IGNORETIMESTAMPS;
                                }
                            lsFQPath = Path.Combine(lsStagingFolder, moTreeActionsetCtl.GetActiveRecord().ID + "." + moAMEngine.AppHandler.BrandingSettings.AdaptionFlagSetFileExtension);
                            File.Delete(lsFQPath);
                            moAMEngine.DownloadDatasetFile(moTreeActionsetCtl.GetActiveRecord().ID, lsFQPath);
                            StreamReader loReader5 = new StreamReader(lsFQPath);
                            string lsActionsetString5 = loReader5.ReadToEnd();
                            loReader5.Dispose();
                            AdaptionFlagSeries loDatasetAdaptionFlags = (AdaptionFlagSeries)AMEngine.Helper.StringFunctions.StringToObject(lsActionsetString5, typeof(AdaptionFlagSeries));
                            if (loDatasetAdaptionFlags == null)
                                {
                    throw new Exception(string.Format("Das Entfernungen-Datenset '{0}' konnte nicht geladen werden", moTreeActionsetCtl.GetActiveRecord().Name));
                    }
                            moResults = loDatasetAdaptionFlags.Merge(AssessmentContainer.DatastoreHandler, AssessmentContainer.ClasstreeHandler, AssessmentContainer.DocumentTreeHandler, AssessmentContainer.DialogTreeHandler, moAMEngine.CurrentWinUser, liMergeFlagsEs);
                        using (ZipFile loZipHistoryWriter = dorvitec.SharpZip.LoadFile(FQLocalWorkingCopyHistoryFile, "", UseZip64.On))
                            {
                            AMEngine.Helper.ContainerFunctions.HistoryWriter.Merge.WriteAdaptionFlagsLog(loZipHistoryWriter, moResults, loDatasetAdaptionFlags.Name, moAMEngine.CurrentWinUser);
                            AMEngine.Helper.ContainerFunctions.HistoryWriter.CSV.WriteAdaptionFlagsLog(loZipHistoryWriter, moResults, null, moAMEngine.CurrentWinUser);
                            loZipHistoryWriter.Close();
                            }
                        break;
                    // Predicted-effort datasets follow the adaption-flag pattern: history flag
                    // only, with the optional timestamp flag.
                    case (int)AuditData.DatasetTypeEnum.DS_PREDICTIONMATRIX:
                        Cursor.Current = Cursors.WaitCursor;
                            PritaNex.Handler.ShowProgress(lcLabels.Labels.T_ApplyDataset, "", true, 3, this);
                            lsFileFunction = string.Format(lcLabels.Messages.Informations.T1_ApplyDatasetTo, lcLabels.Labels.T_PredictionEfforts + "...");
                            PritaNex.Handler.NextProgressStep(lsFileFunction);
                            int liMergeFlagsGa = 0;
                            liMergeFlagsGa = liMergeFlagsGa | (int)AuditData.Merge.MergeFlag.MF_HISTORIZEDATA;
                            if (chkIgnoreAllTimestamps.Checked)
                                {
                                liMergeFlagsGa = liMergeFlagsGa | (int)AuditData.Merge.MergeFlag.MF_IGNORETIMESTAMPS;
                                }
                            lsFQPath = Path.Combine(lsStagingFolder, moTreeActionsetCtl.GetActiveRecord().ID + "." + moAMEngine.AppHandler.BrandingSettings.PredictedEffortSetFileExtension);
                            File.Delete(lsFQPath);
                            moAMEngine.DownloadDatasetFile(moTreeActionsetCtl.GetActiveRecord().ID, lsFQPath);
                            StreamReader loReader6 = new StreamReader(lsFQPath);
                            string lsActionsetString6 = loReader6.ReadToEnd();
                            loReader6.Dispose();
                            PredictedEffortSeries loDatasetPredictedEfforts = (PredictedEffortSeries)AMEngine.Helper.StringFunctions.StringToObject(lsActionsetString6, typeof(PredictedEffortSeries));
                            if (loDatasetPredictedEfforts == null)
                                {
                            throw new Exception(string.Format("Das Aufwände-Datenset '{0}' konnte nicht geladen werden", moTreeActionsetCtl.GetActiveRecord().Name));
                            }
                            moResults = loDatasetPredictedEfforts.Merge(AssessmentContainer.DatastoreHandler, AssessmentContainer.ClasstreeHandler, AssessmentContainer.DocumentTreeHandler, AssessmentContainer.DialogTreeHandler, moAMEngine.CurrentWinUser, liMergeFlagsGa);
                        using (ZipFile loZipHistoryWriter = dorvitec.SharpZip.LoadFile(FQLocalWorkingCopyHistoryFile, "", UseZip64.On))
                            {
                            AMEngine.Helper.ContainerFunctions.HistoryWriter.Merge.WritePredictedEffortsLog(loZipHistoryWriter, moResults, loDatasetPredictedEfforts.Name, moAMEngine.CurrentWinUser);
                            AMEngine.Helper.ContainerFunctions.HistoryWriter.CSV.WritePredictedEffortsLog(loZipHistoryWriter, moResults);
                            loZipHistoryWriter.Close();
                            }
                        break;
                    }

                // Repeats the last progress text, then pauses 500 ms before closing the progress
                // display.
                PritaNex.Handler.NextProgressStep(lsFileFunction);
                System.Threading.Thread.Sleep(500);
                PritaNex.Handler.CloseProgress();
                Cursor = Cursors.Default;


                    // Shows the merge log read-only in a text dialog sized to this form's minimum
                    // size (775 by 554). BuildTextLog is called on moResults, which stays null
                    // when the value branch ran with no selected row.
                    frmLongTextEdit loDlg = new frmLongTextEdit(moAMEngine, moFrmMain)
                    {
                    Width = MinimumSize.Width,
                    Height = MinimumSize.Height,
                    Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + lcLabels.Labels.T_Result,
                    Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application", PritaNex.IconHandler.ImageSizes.Size16x16),
                    EditString = moResults.BuildTextLog(),
                    };
                        loDlg.txtString.Font = new System.Drawing.Font("Arial", 10);
                        loDlg.txtString.ReadOnly = true;
                        loDlg.ShowDialog(this);
                        // Set only after the result dialog has been closed, so an exception
                        // earlier in the apply leaves it false.
                        ActionsetWasApplied = true;

                    //Werteübersicht aktualisieren
                    ListViewItem loItem = lvDatasetPoints.SelectedItems[0];
                    // Only rows with a class path are refreshed. The merge points are rebuilt from
                    // the updated class tree, and the row whose path matches gets its new point
                    // object and new assigned and repetition counts.
                    if (!string.IsNullOrWhiteSpace(loItem.SubItems[1].Text))
                        {
                        foreach (ValuesSeriesMergePoint loPoint in ValuesSeries.GetValueSetPoints(AssessmentContainer.ClasstreeHandler))
                            {
                            if ((loPoint.ClassPath ?? "") == (loItem.SubItems[1].Text ?? ""))
                                {
                                loItem.Tag = loPoint;
                                // Column indexes follow FillListview: 5 is the assigned counter
                                // and 6 the repetition-answers counter.
                                loItem.SubItems[5].Text = loPoint.AssignedCounter.ToString();
                                loItem.SubItems[6].Text = loPoint.RepetitionAnswersCounter.ToString();
                                break;
                                }
                            }
                        }
                    }
                catch (Exception ex)
                    {
                    // Messages starting with "INF_" (any case) count as informational: they are
                    // logged at Info level without the prefix and shown to the user in a message
                    // dialog. All other exceptions are logged as errors and passed to the main
                    // form's exception handler. A message shorter than four characters makes
                    // Substring throw inside this catch.
                    if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
                        {
                        moLogger.Info("btnApply_Click: {0}", ex.Message.Substring(4));
                        moFrmMain.ErrorMsgDialog(moFrmMain, ex.Message);
                        }
                    else
                        {
                        moLogger.Error("btnApply_Click: {0}", ex);
                        moFrmMain.HandleException(this, ex);
                        }
                    }
                finally
                    {
                    // Always runs, so the progress display is closed and the cursor reset even
                    // after an early return or an exception.
                    PritaNex.Handler.CloseProgress();
                    Cursor.Current = Cursors.Default;
                    }
                }
            RenviVik.Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Keeps the selection valid: a row may stay selected only if its text is one of the
        /// allowed target names, or if it is the root row while in "noValueDataset" mode. Any other
        /// row is deselected again. Deselecting raises this event once more with nothing selected,
        /// which takes the else branch and disables the apply button.
        /// </summary>
        private void lvDatasetPoints_SelectedIndexChanged(object sender, EventArgs e)
            {
            RenviVik.Logging.TraceEnterMethods(this);
            try
                {
                if (lvDatasetPoints.SelectedItems.Count > 0)
                    {
                    // With msSplitAllowedNames still null, no row passes this check; only the
                    // root-row rule below can enable the button.
                    if (msSplitAllowedNames != null && msSplitAllowedNames.Contains(lvDatasetPoints.SelectedItems[0].Text))
                        {
                        btnApply.Enabled = true;
                        }
                    else if (lvDatasetPoints.SelectedItems[0].Text == PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement && msDSname == "noValueDataset")
                        {
                        // The root row is accepted only for datasets that cannot target data
                        // groups.
                        btnApply.Enabled = true;
                        }
                    else
                        {
                        // A greyed-out row clicked by the user is deselected here, so it never
                        // becomes the apply target.
                        lvDatasetPoints.SelectedItems[0].Selected = false;
                        }
                    }
                else
                    {
                    // No selection means nothing to apply to.
                    btnApply.Enabled = false;
                    }
                }
            catch (Exception ex)
                {
                moLogger.Error("lvDatasetPoints_SelectedIndexChanged: {0}", ex);
                moFrmMain.HandleException(this, ex);
                }
            RenviVik.Logging.TraceLeaveMethods(this);
            }

        #endregion

        #region Tree

        /// <summary>
        /// Converts the selected tree node into a target rule and then updates the list. A null Tag
        /// or a group record becomes "GroupOrNothing". A type above DS_VALUES, or a missing target
        /// flag, becomes "noValueDataset", which allows only the root row. A value dataset with a
        /// target flag is split on ';' into allowed row names. The apply button is then set from
        /// RefreshListView's result.
        /// </summary>
        private void advApplyActionsets_SelectionChanged(object sender, EventArgs e)
            {
            RenviVik.Logging.TraceEnterMethods(this);
            try
                {
                if (advApplyActionsets.SelectedNode != null)
                    {
                    Cursor.Current = Cursors.WaitCursor;
                    // The node Tag is cast straight to DatasetsRecord, so a Tag of another type
                    // throws and reaches the catch block.
                    var loDatasetRec = (auditDAO.Records.DatasetsRecord)advApplyActionsets.SelectedNode.Tag;
                    if (loDatasetRec is null || loDatasetRec.IsGroup)
                        {
                        msDSname = "GroupOrNothing";
                        // Split() with no separator splits on whitespace, so the marker becomes a
                        // one-element array that matches only a row with that exact text.
                        msSplitAllowedNames = msDSname.Split();
                        }
                    else if (loDatasetRec.Type > (int)AuditData.DatasetTypeEnum.DS_VALUES || string.IsNullOrEmpty(loDatasetRec.Targetflag))
                        {
                        // Covers every type value above DS_VALUES and value datasets without a
                        // target flag; these can be applied only to the root element.
                        msDSname = "noValueDataset";
                        msSplitAllowedNames = msDSname.Split();
                        }
                    else if (loDatasetRec != null)
                        {
                        msDSname = loDatasetRec.Targetflag;
                        // Example: target flag "Group A;Group B" gives {"Group A", "Group B"}, and
                        // matching uses the exact list row text, so spaces and letter case must
                        // match.
                        msSplitAllowedNames = msDSname.Split(';');
                        }
                    // RefreshListView recolours and reselects the rows, and its result overrides
                    // whatever the list's selection handler set in the meantime.
                    btnApply.Enabled = RefreshListView();
                    Cursor.Current = Cursors.Default;
                    }
                }
            catch (Exception ex)
                {
                moLogger.Error("advApplyActionsets_SelectionChanged: {0}", ex);
                moFrmMain.HandleException(this, ex);
                }
            RenviVik.Logging.TraceLeaveMethods(this);
            }

        #endregion

        #region Form Events

        /// <summary>
        /// Saves tree column widths, list column widths and form settings while the form closes; an
        /// error is logged and shown but does not cancel the close. Needs moTreeActionsetCtl, which
        /// exists only after ShowImportDialog has run.
        /// </summary>
        private void frmApplyActionsetDialog_FormClosing(object sender, FormClosingEventArgs e)
            {
            RenviVik.Logging.TraceEnterMethods(this);
            try
                {
                moTreeActionsetCtl.SaveTreeColSizes();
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
        /// Puts keyboard focus on the dataset tree once the form is first shown.
        /// </summary>
        private void frmApplyValueActionSetDialog_Shown(object sender, EventArgs e)
            {
            RenviVik.Logging.TraceEnterMethods(this);
            advApplyActionsets.Focus();
            RenviVik.Logging.TraceLeaveMethods(this);
            }

        #endregion

        #region ColSize2

        /// <summary>
        /// Restores each list column width from the dynamic settings under "&lt;list
        /// name&gt;.CS_&lt;index&gt;", with the designer width as default. Example: the first
        /// column uses "lvDatasetPoints.CS_0" and defaults to 150. Widths are matched to columns by
        /// position, so reordering the columns moves the saved widths with them.
        /// </summary>
        private void RestoreColSizes()
            {
            RenviVik.Logging.TraceEnterMethods(this);
            int liCounter = 0;
            foreach (ColumnHeader loColumnHeader in lvDatasetPoints.Columns)
                {
                // RestoreNumericValue is cast to int; the current width serves as the fallback
                // when nothing has been saved yet.
                loColumnHeader.Width = (int)moAMEngine.AppHandler.DynamicSettings.RestoreNumericValue(lvDatasetPoints.Name + ".CS_" + liCounter, loColumnHeader.Width);
                liCounter += 1;
                }
            RenviVik.Logging.TraceLeaveMethods(this);
            }

        /// <summary>
        /// Writes the current width of each column under the same position-based keys that
        /// RestoreColSizes reads, so both methods must go through the columns in the same order.
        /// </summary>
        private void SaveColSizes()
            {
            RenviVik.Logging.TraceEnterMethods(this);
            int liCounter = 0;
            foreach (ColumnHeader loColumnHeader in lvDatasetPoints.Columns)
                {
                moAMEngine.AppHandler.DynamicSettings.SetNumericValue(lvDatasetPoints.Name + ".CS_" + liCounter, loColumnHeader.Width);
                liCounter += 1;
                }
            RenviVik.Logging.TraceLeaveMethods(this);
            }

        #endregion

    }
    }
