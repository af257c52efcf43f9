/*
 * Shows a modal dialog that creates or edits a subject or a subject group, with a name and a
 * description. The caller sets IdSubject, IdParentGroup, IsGroup and the name and description
 * fields, then calls ShowDialogCreate or ShowDialogEdit. Each of these stores the engine and main
 * form, picks a title and image, fills the controls through SetupControls, and blocks in
 * ShowDialog. In edit mode, a timer keeps refreshing a record lock on the subject until the dialog
 * closes. FormClosing checks the entered name against existing records, can keep the dialog open,
 * and writes the final text back into the public fields.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

using static PritaNex.Handler;
using AMEngine.Helper;
using DevComponents.DotNetBar;
using Logging = RenviVik.Logging;

namespace RenvaTix.GUI.ModalForms;

public class frmSubjectCUDialog : System.Windows.Forms.Form
{
	private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
	private AMEngine.Engine moAMEngine;
	private frmMain moFrmMain;
	public Guid IdSubject;
	public Guid IdParentGroup;
	public string SubjectOrGroupName;
	public string SubjectOrGroupDescription;
	public bool IsGroup;
	private string msMsgBoxTitle = "";
	private string msPrevSubjectName = string.Empty;
	private bool mbNameChanged;
	private bool mbDescriptionChanged;
	private bool mbEditMode;
	private Image moLblItemImage;
	private System.ComponentModel.IContainer components;
	private System.Windows.Forms.Timer _moLockTimer;
	/// <summary>
	/// The setter moves the Tick handler from the old timer to the new one, so assigning null also
	/// unsubscribes. Both accessors are synchronized on this instance.
	/// </summary>
	private System.Windows.Forms.Timer moLockTimer
	{
		[MethodImpl(MethodImplOptions.Synchronized)]
		get
		{
			return _moLockTimer;
		}
		[MethodImpl(MethodImplOptions.Synchronized)]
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
	public frmSubjectCUDialog()
	{
		InitializeComponent();
	}
	/// <summary>
	/// This needs moAMEngine, msMsgBoxTitle and moLblItemImage set first, so it runs only from the
	/// two ShowDialog methods after they assign them.
	/// </summary>
	public void SetupControls()
	{
		Logging.TraceEnterMethods(this, "");
		Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + msMsgBoxTitle;
		Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application", PritaNex.IconHandler.ImageSizes.Size16x16);
		lblItem.Text = msMsgBoxTitle;
		lblItem.Image = moLblItemImage;
		btnCancel.Text = LanguageHandler.AllText.Labels.T_Cancel;
		lblName.Text = LanguageHandler.AllText.Labels.T_Name + ":";
		lblDescription.Text = LanguageHandler.AllText.Labels.T_Description + ":";
		if (!string.IsNullOrEmpty(SubjectOrGroupName))
		{
			txtName.Text = SubjectOrGroupName;
			// msPrevSubjectName keeps the starting name. FormClosing uses it to detect a rename
			// and to restore the name after a rejection.
			msPrevSubjectName = SubjectOrGroupName;
		}
		else
		{
			if (IsGroup)
			{
				txtName.Text = LanguageHandler.AllText.Specials.T_NewGroupDefaultName;
			}
			else
			{
				txtName.Text = LanguageHandler.AllText.Specials.T_NewSubjectDefaultName;
			}
		}
		txtDescription.Text = SubjectOrGroupDescription;
		// Filling the text boxes above raises both TextChanged handlers, which set these flags.
		// Resetting them here means only the user's edits count as changes.
		mbNameChanged = false;
		mbDescriptionChanged = false;
		Logging.TraceLeaveMethods(this, "");
	}
	private void moLockTimer_Tick(object sender, EventArgs e)
	{
		Logging.TraceEnterMethods(this, "");
		try
		{
			// This refreshes the lock for RecordLockDuration on every tick. On failure the timer
			// is stopped so the same error is not reported on each later tick.
			moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Subject, IdSubject, moFrmMain.RecordLockDuration, "");
		}
		catch (Exception errExc)
		{
			moLockTimer.Stop();
			moLogger.Error("moLockTimer_Tick: {0}", errExc);
			moFrmMain.HandleException(this, errExc, false);
		}
		Logging.TraceLeaveMethods(this, "");
	}
	/// <summary>
	/// Builds a backslash-terminated path by recursing on each record's Parent until a read returns
	/// null. For example, B whose parent is A gives "A\" from the recursion, so the result is
	/// "A\B\".
	/// </summary>
	private string GetParentGroupRec(Guid poID)
	{
		Logging.TraceEnterMethods(this, "");
		var result = "";
		auditDAO.Records.SubjectsRecord row1 = moAMEngine.DAOReadSubject(poID, true);
		if (row1 != null)
		{
			var parentPath = GetParentGroupRec(row1.Parent);
			result = string.IsNullOrEmpty(parentPath) ? row1.Name + "\\" : parentPath + row1.Name + "\\";
		}
		Logging.TraceLeaveMethods(this, "");
		return result;
	}
	public DialogResult ShowDialogEdit(AMEngine.Engine poAMEngine, frmMain poFrmMain)
	{
		Logging.TraceEnterMethods(this, "");
		moAMEngine = poAMEngine;
		moFrmMain = poFrmMain;
		mbEditMode = true;
		btnOK.Text = LanguageHandler.AllText.Labels.T_Save;
		if (IsGroup)
		{
			msMsgBoxTitle = LanguageHandler.AllText.Labels.T_EditGroup;
			moLblItemImage = moAMEngine.AppHandler.IconHandler.GetImage("subject_group", PritaNex.IconHandler.ImageSizes.Size24x24);
		}
		else
		{
			msMsgBoxTitle = LanguageHandler.AllText.Labels.T_EditSubject;
			moLblItemImage = moAMEngine.AppHandler.IconHandler.GetImage("subject_edit", PritaNex.IconHandler.ImageSizes.Size24x24);
		}
		SetupControls();
		btnCancel.Text = LanguageHandler.AllText.Labels.T_Close;
		// OK stays disabled until a TextChanged handler enables it, so an untouched edit can only
		// be closed.
		btnOK.Enabled = false;
		// The timer is started before ShowDialog blocks. FormClosing stops and disposes it.
		moLockTimer = new System.Windows.Forms.Timer
		{
			Interval = moFrmMain.RecordLockTimerInterval
		};
		moLockTimer.Start();
		Logging.TraceLeaveMethods(this, "");
		return ShowDialog();
	}
	public DialogResult ShowDialogCreate(AMEngine.Engine poAMEngine, int piNextNewCount, frmMain poFrmMain)
	{
		Logging.TraceEnterMethods(this, "");
		moAMEngine = poAMEngine;
		moFrmMain = poFrmMain;
		btnOK.Text = LanguageHandler.AllText.Labels.T_CreateUC;
		if (IsGroup)
		{
			msMsgBoxTitle = LanguageHandler.AllText.Labels.T_CreateGroup;
			moLblItemImage = moAMEngine.AppHandler.IconHandler.GetImage("subject_group_add", PritaNex.IconHandler.ImageSizes.Size24x24);
		}
		else
		{
			msMsgBoxTitle = LanguageHandler.AllText.Labels.T_CreateSubject;
			moLblItemImage = moAMEngine.AppHandler.IconHandler.GetImage("subject_add", PritaNex.IconHandler.ImageSizes.Size24x24);
		}
		SetupControls();
		// A count of 2 turns a default name "X" into "X (2)". A count of 0 or less leaves the name
		// as it is.
		if (piNextNewCount > 0)
		{
			txtName.Text = txtName.Text + " (" + piNextNewCount + ")";
		}
		// This is set after the suffix is added, so closing with the suggested name unchanged is
		// not treated as a rename.
		msPrevSubjectName = txtName.Text;
		Logging.TraceLeaveMethods(this, "");
		return ShowDialog();
	}
	private void frmSubjectCUDialog_FormClosing(object sender, FormClosingEventArgs e)
	{
		Logging.TraceEnterMethods(this, "");
		try
		{
			// The flag is recomputed from the actual text, so typing and then restoring the
			// original name counts as no change.
			mbNameChanged = ((txtName.Text ?? "") != (msPrevSubjectName ?? ""));
			// A cancel after edits asks for confirmation. Answering No cancels the close and keeps
			// the dialog open.
			if (DialogResult == DialogResult.Cancel && (mbNameChanged | mbDescriptionChanged))
			{
				if (MessageBoxEx.Show(this, LanguageHandler.AllText.Messages.Questions.T_CancelEditYN, msMsgBoxTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
				{
					e.Cancel = true;
					return;
				}
			}
			else
			{
				// This branch runs for OK, and also for Cancel when nothing was changed.
				if (mbNameChanged)
				{
					var nameRejected = false;
					if (string.IsNullOrEmpty(txtName.Text))
					{
						MessageBoxEx.Show(this, LanguageHandler.AllText.Messages.Informations.T_NameMustBeEntered, msMsgBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
						nameRejected = true;
					}
					else
					{
						if (IsGroup)
						{
							// Groups are checked for name clashes only within IdParentGroup.
							// Subjects below are checked by name alone.
							auditDAO.Records.SubjectsRecord existingGroup = moAMEngine.DAOReadSubjectsGroup(txtName.Text, IdParentGroup);
							if (existingGroup is not null)
							{
								// A found record counts as a clash only when its name differs from
								// the starting name.
								if ((existingGroup.Name ?? "") != (msPrevSubjectName ?? ""))
								{
									MessageBoxEx.Show(this, string.Format(LanguageHandler.AllText.Messages.Informations.T1_NameExistsInGroup, txtName.Text), msMsgBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
									nameRejected = true;
								}
							}
						}
						else
						{
							auditDAO.Records.SubjectsRecord existingSubject = moAMEngine.DAOReadSubject(txtName.Text);
							if (existingSubject is not null)
							{
								if ((existingSubject.Name ?? "") != (msPrevSubjectName ?? ""))
								{
									MessageBoxEx.Show(this, LanguageHandler.AllText.Messages.Informations.T_SubjectNameExists, msMsgBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
									nameRejected = true;
								}
							}
						}
					}
					// On rejection, the previous name is restored if it is not blank. Setting
					// txtName.Text raises TextChanged again, which is why mbNameChanged is cleared
					// after it. The close is then cancelled.
					if (nameRejected)
					{
						if (!string.IsNullOrWhiteSpace(msPrevSubjectName))
						{
							txtName.Text = msPrevSubjectName;
							SubjectOrGroupName = msPrevSubjectName;
							mbNameChanged = false;
						}
						txtName.Focus();
						e.Cancel = true;
						return;
					}
				}
				else if (!mbDescriptionChanged && mbEditMode)
				{
					// An edit with neither field changed is reported as Cancel even if OK was
					// pressed.
					DialogResult = DialogResult.Cancel;
				}
				// The final values are copied out, where the caller can read them after ShowDialog
				// returns.
				SubjectOrGroupName = txtName.Text;
				SubjectOrGroupDescription = txtDescription.Text;
			}
		}
		catch (Exception errExc)
		{
			// Errors are logged and passed to the main form. The close still goes ahead unless
			// e.Cancel was already set.
			moLogger.Error("FormClosing: {0}", errExc);
			moFrmMain.HandleException(this, errExc, false);
		}
		finally
		{
			// The lock timer is stopped and released whenever the close goes ahead, even if the
			// handling throws.
			if (moLockTimer != null && !e.Cancel)
			{
				moLockTimer.Stop();
				moLockTimer.Dispose();
				moLockTimer = null;
			}
		}
		Logging.TraceLeaveMethods(this, "");
	}
	private void txtName_TextChanged(object sender, EventArgs e)
	{
		Logging.TraceEnterMethods(this, "");
		try
		{
			mbNameChanged = true;
			// After any edit, the Close label set by ShowDialogEdit changes back to Cancel and OK
			// becomes available.
			btnCancel.Text = LanguageHandler.AllText.Labels.T_Cancel;
			btnOK.Enabled = true;
		}
		catch (Exception errExc)
		{
			moLogger.Error(errExc, "txtName_TextChanged: {0}", errExc.Message);
			moFrmMain.HandleException(this, errExc, false);
		}
		Logging.TraceLeaveMethods(this, "");
	}
	private void txtDescription_TextChanged(object sender, EventArgs e)
	{
		Logging.TraceEnterMethods(this, "");
		try
		{
			mbDescriptionChanged = true;
			// The description field follows the text box on every change, not only when the dialog
			// closes.
			SubjectOrGroupDescription = txtDescription.Text;
			btnCancel.Text = LanguageHandler.AllText.Labels.T_Cancel;
			btnOK.Enabled = true;
		}
		catch (Exception errExc)
		{
			moLogger.Error(errExc, "txtDescription_TextChanged: {0}", errExc.Message);
			moFrmMain.HandleException(this, errExc, false);
		}
		Logging.TraceLeaveMethods(this, "");
	}
	private void frmSubjectCUDialog_Shown(object sender, EventArgs e)
	{
		Logging.TraceEnterMethods(this, "");
		try
		{
			// Edit mode focuses the description, and create mode focuses the name.
			if (mbEditMode)
			{
				GUIFunctions.SetFocus(txtDescription, false);
			}
			else
			{
				GUIFunctions.SetFocus(txtName, true);
			}
		}
		catch (Exception errExc)
		{
			moLogger.Error(errExc, "Shown: {0}", errExc.Message);
			moFrmMain.HandleException(this, errExc, false);
		}
		Logging.TraceLeaveMethods(this, "");
	}
	/// <summary>
	/// Only the designer container is disposed here. The lock timer is released in FormClosing.
	/// </summary>
	[DebuggerNonUserCode()]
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
	/// btnOK and btnCancel carry DialogResult values, so clicking them closes the dialog with that
	/// result, and CancelButton maps Escape to btnCancel. The "%" texts are replaced by
	/// SetupControls and the ShowDialog methods. Controls are added in reverse docking order: the
	/// last added, lblItem, docks first at the top, and the Fill panel takes the space that
	/// remains.
	/// </summary>
	[DebuggerStepThrough()]
	private void InitializeComponent()
	{
		PanelEx1 = new PanelEx();
		btnOK = new ButtonX();
		btnCancel = new ButtonX();
		PanelEx2 = new PanelEx();
		txtName = new DevComponents.DotNetBar.Controls.TextBoxX();
		lblName = new LabelX();
		PanelEx3 = new PanelEx();
		txtDescription = new DevComponents.DotNetBar.Controls.TextBoxX();
		lblDescription = new LabelX();
		lblItem = new LabelX();
		PanelEx1.SuspendLayout();
		PanelEx2.SuspendLayout();
		PanelEx3.SuspendLayout();
		SuspendLayout();
		PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
		PanelEx1.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
		PanelEx1.Controls.Add(btnOK);
		PanelEx1.Controls.Add(btnCancel);
		PanelEx1.DisabledBackColor = System.Drawing.Color.Empty;
		PanelEx1.Dock = DockStyle.Bottom;
		PanelEx1.Location = new System.Drawing.Point(0, 158);
		PanelEx1.Margin = new Padding(2);
		PanelEx1.Name = "PanelEx1";
		PanelEx1.Size = new System.Drawing.Size(507, 33);
		PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center;
		PanelEx1.Style.BackColor1.ColorSchemePart = eColorSchemePart.PanelBackground;
		PanelEx1.Style.Border = eBorderType.SingleLine;
		PanelEx1.Style.BorderColor.ColorSchemePart = eColorSchemePart.PanelBorder;
		PanelEx1.Style.ForeColor.ColorSchemePart = eColorSchemePart.PanelText;
		PanelEx1.Style.GradientAngle = 90;
		PanelEx1.TabIndex = 8;
		btnOK.AccessibleRole = AccessibleRole.PushButton;
		btnOK.ColorTable = eButtonColor.OrangeWithBackground;
		btnOK.DialogResult = DialogResult.OK;
		btnOK.Dock = DockStyle.Right;
		btnOK.Location = new System.Drawing.Point(357, 0);
		btnOK.Margin = new Padding(2);
		btnOK.Name = "btnOK";
		btnOK.Size = new System.Drawing.Size(75, 33);
		btnOK.Style = eDotNetBarStyle.StyleManagerControlled;
		btnOK.TabIndex = 6;
		btnOK.Text = "%Erstellen";
		btnCancel.AccessibleRole = AccessibleRole.PushButton;
		btnCancel.ColorTable = eButtonColor.OrangeWithBackground;
		btnCancel.DialogResult = DialogResult.Cancel;
		btnCancel.Dock = DockStyle.Right;
		btnCancel.Location = new System.Drawing.Point(432, 0);
		btnCancel.Margin = new Padding(2);
		btnCancel.Name = "btnCancel";
		btnCancel.Size = new System.Drawing.Size(75, 33);
		btnCancel.Style = eDotNetBarStyle.StyleManagerControlled;
		btnCancel.TabIndex = 7;
		btnCancel.Text = "%Abbrechen";
		PanelEx2.CanvasColor = System.Drawing.SystemColors.Control;
		PanelEx2.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
		PanelEx2.Controls.Add(txtName);
		PanelEx2.Controls.Add(lblName);
		PanelEx2.DisabledBackColor = System.Drawing.Color.Empty;
		PanelEx2.Dock = DockStyle.Top;
		PanelEx2.Location = new System.Drawing.Point(0, 36);
		PanelEx2.Margin = new Padding(2);
		PanelEx2.Name = "PanelEx2";
		PanelEx2.Padding = new Padding(4);
		PanelEx2.Size = new System.Drawing.Size(507, 29);
		PanelEx2.Style.Alignment = System.Drawing.StringAlignment.Center;
		PanelEx2.Style.BackColor1.ColorSchemePart = eColorSchemePart.PanelBackground;
		PanelEx2.Style.BorderColor.ColorSchemePart = eColorSchemePart.PanelBorder;
		PanelEx2.Style.ForeColor.ColorSchemePart = eColorSchemePart.PanelText;
		PanelEx2.Style.GradientAngle = 90;
		PanelEx2.TabIndex = 12;
		txtName.BackColor = System.Drawing.Color.White;
		txtName.Border.Class = "TextBoxBorder";
		txtName.Border.CornerType = eCornerType.Square;
		txtName.DisabledBackColor = System.Drawing.Color.White;
		txtName.Dock = DockStyle.Fill;
		txtName.ForeColor = System.Drawing.Color.Black;
		txtName.Location = new System.Drawing.Point(79, 4);
		txtName.Margin = new Padding(2);
		txtName.Name = "txtName";
		txtName.PreventEnterBeep = true;
		txtName.Size = new System.Drawing.Size(424, 20);
		txtName.TabIndex = 0;
		txtName.TextChanged += new EventHandler(txtName_TextChanged);
		lblName.BackgroundStyle.CornerType = eCornerType.Square;
		lblName.Dock = DockStyle.Left;
		lblName.Location = new System.Drawing.Point(4, 4);
		lblName.Margin = new Padding(2);
		lblName.Name = "lblName";
		lblName.Size = new System.Drawing.Size(75, 21);
		lblName.TabIndex = 0;
		lblName.Text = "%Name:";
		PanelEx3.CanvasColor = System.Drawing.SystemColors.Control;
		PanelEx3.ColorSchemeStyle = eDotNetBarStyle.StyleManagerControlled;
		PanelEx3.Controls.Add(txtDescription);
		PanelEx3.Controls.Add(lblDescription);
		PanelEx3.DisabledBackColor = System.Drawing.Color.Empty;
		PanelEx3.Dock = DockStyle.Fill;
		PanelEx3.Location = new System.Drawing.Point(0, 65);
		PanelEx3.Margin = new Padding(2);
		PanelEx3.Name = "PanelEx3";
		PanelEx3.Padding = new Padding(4);
		PanelEx3.Size = new System.Drawing.Size(507, 93);
		PanelEx3.Style.Alignment = System.Drawing.StringAlignment.Center;
		PanelEx3.Style.BackColor1.ColorSchemePart = eColorSchemePart.PanelBackground;
		PanelEx3.Style.BorderColor.ColorSchemePart = eColorSchemePart.PanelBorder;
		PanelEx3.Style.ForeColor.ColorSchemePart = eColorSchemePart.PanelText;
		PanelEx3.Style.GradientAngle = 90;
		PanelEx3.TabIndex = 19;
		txtDescription.BackColor = System.Drawing.Color.White;
		txtDescription.Border.Class = "TextBoxBorder";
		txtDescription.Border.CornerType = eCornerType.Square;
		txtDescription.DisabledBackColor = System.Drawing.Color.White;
		txtDescription.Dock = DockStyle.Fill;
		txtDescription.ForeColor = System.Drawing.Color.Black;
		txtDescription.Location = new System.Drawing.Point(79, 4);
		txtDescription.Margin = new Padding(2);
		txtDescription.Multiline = true;
		txtDescription.Name = "txtDescription";
		txtDescription.PreventEnterBeep = true;
		txtDescription.ScrollBars = ScrollBars.Vertical;
		txtDescription.Size = new System.Drawing.Size(424, 85);
		txtDescription.TabIndex = 5;
		txtDescription.TextChanged += new EventHandler(txtDescription_TextChanged);
		lblDescription.BackgroundStyle.CornerType = eCornerType.Square;
		lblDescription.Dock = DockStyle.Left;
		lblDescription.Location = new System.Drawing.Point(4, 4);
		lblDescription.Margin = new Padding(2);
		lblDescription.Name = "lblDescription";
		lblDescription.Size = new System.Drawing.Size(75, 85);
		lblDescription.TabIndex = 0;
		lblDescription.Text = "%Beschreibung:";
		lblDescription.TextLineAlignment = System.Drawing.StringAlignment.Near;
		lblItem.BackgroundStyle.CornerType = eCornerType.Square;
		lblItem.Dock = DockStyle.Top;
		lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
		lblItem.Image = Properties.Resources.Application24;
		lblItem.ImageTextSpacing = 5;
		lblItem.Location = new System.Drawing.Point(0, 0);
		lblItem.Margin = new Padding(2);
		lblItem.Name = "lblItem";
		lblItem.Size = new System.Drawing.Size(507, 36);
		lblItem.TabIndex = 49;
		lblItem.Text = "%Gegenstand bearbeiten";
		AutoScaleDimensions = new System.Drawing.SizeF(96.0F, 96.0F);
		AutoScaleMode = AutoScaleMode.Dpi;
		CancelButton = btnCancel;
		ClientSize = new System.Drawing.Size(507, 191);
		Controls.Add(PanelEx3);
		Controls.Add(PanelEx2);
		Controls.Add(PanelEx1);
		Controls.Add(lblItem);
		DoubleBuffered = true;
		Margin = new Padding(2);
		MaximizeBox = false;
		MinimizeBox = false;
		MinimumSize = new System.Drawing.Size(523, 230);
		Name = "frmSubjectCUDialog";
		StartPosition = FormStartPosition.CenterScreen;
		Text = "frmSubjectCUDialog";
		FormClosing += new FormClosingEventHandler(frmSubjectCUDialog_FormClosing);
		Shown += new EventHandler(frmSubjectCUDialog_Shown);
		PanelEx1.ResumeLayout(false);
		PanelEx2.ResumeLayout(false);
		PanelEx3.ResumeLayout(false);
		ResumeLayout(false);
	}

	/// <summary>
	/// Designer-created controls, assigned in InitializeComponent.
	/// </summary>
	internal PanelEx PanelEx1;
	internal ButtonX btnOK;
	internal ButtonX btnCancel;
	internal PanelEx PanelEx2;
	internal DevComponents.DotNetBar.Controls.TextBoxX txtName;
	internal LabelX lblName;
	internal PanelEx PanelEx3;
	internal DevComponents.DotNetBar.Controls.TextBoxX txtDescription;
	internal LabelX lblDescription;
	internal LabelX lblItem;
}
