/*
 * A modal dialog that creates or edits an archive group's name and description. The caller fills
 * the public fields, then calls ShowDialogEdit or ShowDialogCreate. Each of these stores the
 * engine and main form, sets the title, button text and header image, and calls SetupControls to
 * load the fields into the text boxes before showing the form. The TextChanged handlers mark edits
 * and enable OK. FormClosing confirms a cancel that has pending edits; otherwise it checks that a
 * changed name is non-empty and not used by another group under IdParentGroup, keeps the dialog
 * open on failure, and else copies the texts back into the public fields.
 */
using System.Drawing;


namespace RenvaTix.GUI.ModalForms
{
	public class frmArchiveGroupCUDialog : System.Windows.Forms.Form
	{

		//Form overrides dispose to clean up the component list.
		[System.Diagnostics.DebuggerNonUserCode()]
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
	#region Felderklärung

		//Required by the Windows Form Designer
		private System.ComponentModel.IContainer components;

		//NOTE: The following procedure is required by the Windows Form Designer
		//It can be modified using the Windows Form Designer.  
		//Do not modify it using the code editor.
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
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			PanelEx1 = new DevComponents.DotNetBar.PanelEx();
			btnOK = new DevComponents.DotNetBar.ButtonX();
			btnCancel = new DevComponents.DotNetBar.ButtonX();
			PanelEx2 = new DevComponents.DotNetBar.PanelEx();
			txtName = new DevComponents.DotNetBar.Controls.TextBoxX();
			lblName = new DevComponents.DotNetBar.LabelX();
			PanelEx3 = new DevComponents.DotNetBar.PanelEx();
			txtDescription = new DevComponents.DotNetBar.Controls.TextBoxX();
			lblDescription = new DevComponents.DotNetBar.LabelX();
			lblItem = new DevComponents.DotNetBar.LabelX();
			PanelEx1.SuspendLayout();
			PanelEx2.SuspendLayout();
			PanelEx3.SuspendLayout();
			SuspendLayout();
			// 
			// PanelEx1
			// 
			PanelEx1.CanvasColor = System.Drawing.SystemColors.Control;
			PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2010;
			PanelEx1.Controls.Add(this.btnOK);
			PanelEx1.Controls.Add(this.btnCancel);
			PanelEx1.DisabledBackColor = System.Drawing.Color.Empty;
			PanelEx1.Dock = System.Windows.Forms.DockStyle.Bottom;
			PanelEx1.Location = new System.Drawing.Point(0, 175);
			PanelEx1.Margin = new System.Windows.Forms.Padding(2);
			PanelEx1.Name = "PanelEx1";
			PanelEx1.Size = new System.Drawing.Size(507, 33);
			PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center;
			PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
			PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder;
			PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			PanelEx1.Style.GradientAngle = 90;
			PanelEx1.TabIndex = 8;
			// 
			// btnOK
			// 
			btnOK.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			btnOK.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
			btnOK.Dock = System.Windows.Forms.DockStyle.Right;
			btnOK.Location = new System.Drawing.Point(357, 0);
			btnOK.Margin = new System.Windows.Forms.Padding(2);
			btnOK.Name = "btnOK";
			btnOK.Size = new System.Drawing.Size(75, 33);
			btnOK.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010;
			btnOK.TabIndex = 6;
			btnOK.Text = "%Speichern";
			// 
			// btnCancel
			// 
			btnCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			btnCancel.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			btnCancel.Dock = System.Windows.Forms.DockStyle.Right;
			btnCancel.Location = new System.Drawing.Point(432, 0);
			btnCancel.Margin = new System.Windows.Forms.Padding(2);
			btnCancel.Name = "btnCancel";
			btnCancel.Size = new System.Drawing.Size(75, 33);
			btnCancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010;
			btnCancel.TabIndex = 7;
			btnCancel.Text = "%Abbrechen";
			// 
			// PanelEx2
			// 
			PanelEx2.CanvasColor = System.Drawing.SystemColors.Control;
			PanelEx2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2010;
			PanelEx2.Controls.Add(this.txtName);
			PanelEx2.Controls.Add(this.lblName);
			PanelEx2.DisabledBackColor = System.Drawing.Color.Empty;
			PanelEx2.Dock = System.Windows.Forms.DockStyle.Top;
			PanelEx2.Location = new System.Drawing.Point(0, 36);
			PanelEx2.Margin = new System.Windows.Forms.Padding(2);
			PanelEx2.Name = "PanelEx2";
			PanelEx2.Padding = new System.Windows.Forms.Padding(5);
			PanelEx2.Size = new System.Drawing.Size(507, 32);
			PanelEx2.Style.Alignment = System.Drawing.StringAlignment.Center;
			PanelEx2.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			PanelEx2.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder;
			PanelEx2.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			PanelEx2.Style.GradientAngle = 90;
			PanelEx2.TabIndex = 12;
			// 
			// txtName
			// 
			txtName.BackColor = Color.White;
			// 
			// 
			// 
			txtName.Border.Class = "TextBoxBorder";
			txtName.Border.CornerType = DevComponents.DotNetBar.eCornerType.Rectangular;
			txtName.DisabledBackColor = Color.White;
			txtName.Dock = System.Windows.Forms.DockStyle.Fill;
			txtName.ForeColor = Color.Black;
			txtName.Location = new System.Drawing.Point(96, 5);
			txtName.Margin = new System.Windows.Forms.Padding(2);
			txtName.Name = "txtName";
			txtName.PreventEnterBeep = true;
			txtName.Size = new System.Drawing.Size(406, 20);
			txtName.TabIndex = 0;
			txtName.TextChanged += new System.EventHandler(this.txtName_TextChanged);
			// 
			// lblName
			// 
			// 
			// 
			// 
			lblName.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Rectangular;
			lblName.Dock = System.Windows.Forms.DockStyle.Left;
			lblName.Location = new System.Drawing.Point(5, 5);
			lblName.Margin = new System.Windows.Forms.Padding(2);
			lblName.Name = "lblName";
			lblName.Size = new System.Drawing.Size(91, 22);
			lblName.TabIndex = 0;
			lblName.Text = "%Name:";
			lblName.TextLineAlignment = System.Drawing.StringAlignment.Near;
			// 
			// PanelEx3
			// 
			PanelEx3.CanvasColor = System.Drawing.SystemColors.Control;
			PanelEx3.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2010;
			PanelEx3.Controls.Add(this.txtDescription);
			PanelEx3.Controls.Add(this.lblDescription);
			PanelEx3.DisabledBackColor = System.Drawing.Color.Empty;
			PanelEx3.Dock = System.Windows.Forms.DockStyle.Fill;
			PanelEx3.Location = new System.Drawing.Point(0, 68);
			PanelEx3.Margin = new System.Windows.Forms.Padding(2);
			PanelEx3.Name = "PanelEx3";
			PanelEx3.Padding = new System.Windows.Forms.Padding(5);
			PanelEx3.Size = new System.Drawing.Size(507, 107);
			PanelEx3.Style.Alignment = System.Drawing.StringAlignment.Center;
			PanelEx3.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
			PanelEx3.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder;
			PanelEx3.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
			PanelEx3.Style.GradientAngle = 90;
			PanelEx3.TabIndex = 19;
			// 
			// txtDescription
			// 
			txtDescription.BackColor = Color.White;
			// 
			// 
			// 
			txtDescription.Border.Class = "TextBoxBorder";
			txtDescription.Border.CornerType = DevComponents.DotNetBar.eCornerType.Rectangular;
			txtDescription.DisabledBackColor = Color.White;
			txtDescription.Dock = System.Windows.Forms.DockStyle.Fill;
			txtDescription.ForeColor = Color.Black;
			txtDescription.Location = new System.Drawing.Point(96, 5);
			txtDescription.Margin = new System.Windows.Forms.Padding(2);
			txtDescription.Multiline = true;
			txtDescription.Name = "txtDescription";
			txtDescription.PreventEnterBeep = true;
			txtDescription.Size = new System.Drawing.Size(406, 97);
			txtDescription.TabIndex = 5;
			txtDescription.TextChanged += new System.EventHandler(this.txtDescription_TextChanged);
			// 
			// lblDescription
			// 
			// 
			// 
			// 
			lblDescription.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Rectangular;
			lblDescription.Dock = System.Windows.Forms.DockStyle.Left;
			lblDescription.Location = new System.Drawing.Point(5, 5);
			lblDescription.Margin = new System.Windows.Forms.Padding(2);
			lblDescription.Name = "lblDescription";
			lblDescription.Size = new System.Drawing.Size(91, 97);
			lblDescription.TabIndex = 0;
			lblDescription.Text = "%Beschreibung:";
			lblDescription.TextLineAlignment = System.Drawing.StringAlignment.Near;
			// 
			// lblItem
			// 
			// 
			// 
			// 
			lblItem.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Rectangular;
			lblItem.Dock = System.Windows.Forms.DockStyle.Top;
			lblItem.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25f);
			lblItem.Image = Properties.Resources.Application32;
			lblItem.ImageTextSpacing = 5;
			lblItem.Location = new System.Drawing.Point(0, 0);
			lblItem.Margin = new System.Windows.Forms.Padding(2);
			lblItem.Name = "lblItem";
			lblItem.Size = new System.Drawing.Size(507, 36);
			lblItem.TabIndex = 49;
			lblItem.Text = "%Archivgruppe bearbeiten";
			// 
			// frmArchiveGroupCUDialog
			// 
			AcceptButton = btnOK;
			AutoScaleDimensions = new System.Drawing.SizeF(96f, 96f);
			AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			CancelButton = btnCancel;
			ClientSize = new System.Drawing.Size(507, 208);
			Controls.Add(PanelEx3);
			Controls.Add(PanelEx2);
			Controls.Add(PanelEx1);
			Controls.Add(lblItem);
			DoubleBuffered = true;
			Margin = new System.Windows.Forms.Padding(2);
			MaximizeBox = false;
			MinimizeBox = false;
			MinimumSize = new System.Drawing.Size(523, 247);
			Name = "frmArchiveGroupCUDialog";
			Text = "frmArchiveGroupCUDialog";
			FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmArchiveGroupCUDialog_FormClosing);
			Shown += new System.EventHandler(this.frmArchiveGroupCUDialog_Shown);
			PanelEx1.ResumeLayout(false);
			PanelEx2.ResumeLayout(false);
			PanelEx3.ResumeLayout(false);
			ResumeLayout(false);

		}
	#endregion

	#region Felddeklarierungen

		/// <summary>
		/// Name the dialog started with. FormClosing compares the name box against it to detect a
		/// rename and restores it after a failed check; create mode sets it to the proposed name,
		/// including any counter suffix.
		/// </summary>
		private string msPrevArchiveName = string.Empty;

		/// <summary>
		/// Shared by the window caption, header label and message boxes; the ShowDialog methods set
		/// it before SetupControls reads it.
		/// </summary>
		private string msMsgBoxTitle = "";

		public System.Guid IdArchivesRecord;

		/// <summary>
		/// Parent in which FormClosing looks for an existing group with the same name; the caller
		/// sets it before showing the dialog.
		/// </summary>
		public System.Guid IdParentGroup;

		public string ArchiveOrGroupName;

		public string ArchiveOrGroupDescription;

		private AMEngine.Engine moAMEngine;
		private frmMain moFrmMain;
		private readonly PritaNex.LanguageHandler.C_AllText.C_AllLabels moLabels = PritaNex.Handler.LanguageHandler.AllText.Labels;
		private readonly NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();

		/// <summary>
		/// mbNameChanged is recomputed in FormClosing, while mbDescChanged is set only by typing
		/// and cleared by SetupControls.
		/// </summary>
		private bool mbNameChanged = false;
		private bool mbDescChanged = false;
		/// <summary>
		/// Set only by ShowDialogEdit; it chooses the initial focus and lets an OK close without
		/// any change count as Cancel.
		/// </summary>
		private bool mbEditMode = false;

		private System.Drawing.Image moLblItemImage;

	#endregion

		public frmArchiveGroupCUDialog()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Reads moAMEngine, msMsgBoxTitle and moLblItemImage, so both ShowDialog methods assign
		/// those before calling it.
		/// </summary>
		public void SetupControls()
		{
			RenviVik.Logging.TraceEnterMethods(this, "");
			Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + msMsgBoxTitle;
			Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application", PritaNex.IconHandler.ImageSizes.Size16x16);

			// Dialog
			lblItem.Text = msMsgBoxTitle;
			lblItem.Image = moLblItemImage;
			btnCancel.Text = moLabels.T_Cancel;

			lblName.Text = moLabels.T_Name + ":";
			lblDescription.Text = moLabels.T_Description + ":";

			if (!string.IsNullOrEmpty(ArchiveOrGroupName))
			{
				txtName.Text = ArchiveOrGroupName;
				msPrevArchiveName = ArchiveOrGroupName;
			}
			else
			{
				txtName.Text = PritaNex.Handler.LanguageHandler.AllText.Specials.T_NewGroupDefaultName;
			}
			txtDescription.Text = ArchiveOrGroupDescription;

			// Assigning the text boxes above fires their TextChanged handlers, which set these
			// flags; clearing them here keeps the loaded values from counting as user edits.
			mbNameChanged = false;
			mbDescChanged = false;
			RenviVik.Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>Gibt die vollständigen Parentgruppen (von oben nach unten) als String wieder.</summary>
		/// <param name="poID">Guid: ID des Parents.</param>
		/// <returns>String mit den Parentgruppenverzeichnissen.</returns>
		private string GetParentGroupRec(System.Guid poID)
		{
			RenviVik.Logging.TraceEnterMethods(this, "");
			string psParents = string.Empty;
			auditDAO.Records.ArchivesRecord poRootParentRecord = moAMEngine.DAOReadArchive(poID, true);

			if (poRootParentRecord != null)
			{
				// Recursion follows Parent links until a lookup returns null and builds the path
				// on the way back, so the topmost ancestor comes first: B, whose parent A has no
				// readable parent, yields A\B\ with a trailing backslash.
				string sPath = GetParentGroupRec(poRootParentRecord.Parent);
				psParents = string.IsNullOrEmpty(sPath) ? poRootParentRecord.Name + "\\" : sPath + poRootParentRecord.Name + "\\";
			}
			RenviVik.Logging.TraceLeaveMethods(this, "");
			return psParents;
		} // GetParentGroupRec

		/// <summary>Öffnet den Dialog im Editmode und zeigt ihn modal. Daten werden im Methodenaufruf übergeben.</summary>
		/// <param name="poAMEngine">AMEngine: AMEngine-Instansverweis.</param>
		/// <param name="poFrmMain">frmMain: Instansverweis.</param>
		/// <returns>DialogResult: Dialogstatus.</returns>
		public System.Windows.Forms.DialogResult ShowDialogEdit(AMEngine.Engine poAMEngine, frmMain poFrmMain)
		{
			RenviVik.Logging.TraceEnterMethods(this, "");
			moAMEngine = poAMEngine;
			moFrmMain = poFrmMain;
			mbEditMode = true;

			btnOK.Text = moLabels.T_Save;
			msMsgBoxTitle = moLabels.T_EditGroup;
			moLblItemImage = moAMEngine.AppHandler.IconHandler.GetImage("archive_group", PritaNex.IconHandler.ImageSizes.Size24x24);

			SetupControls();

			btnCancel.Text = moLabels.T_Close;
			// SetupControls fired the TextChanged handlers, which enabled OK and renamed Cancel;
			// edit mode restores a disabled Save and a Close button until the user types.
			btnOK.Enabled = false;
			RenviVik.Logging.TraceLeaveMethods(this, "");
			return ShowDialog();
		} // ShowDialogEdit

		/// <summary>Öffnet den Dialog im Createmode und zeigt ihn modal. Daten werden im Methodenaufruf übergeben.</summary>
		/// <param name="poAMEngine">AMEngine: AMEngine-Instansverweis.</param>
		/// <param name="piNextNewCount">Integer: Nächste laufende Nr. bei bereits 'Neu'.</param>
		/// <returns>DialogResult: Dialogstatus.</returns>
		public System.Windows.Forms.DialogResult ShowDialogCreate(AMEngine.Engine poAMEngine, int piNextNewCount, frmMain poFrmMain)
		{
			RenviVik.Logging.TraceEnterMethods(this, "");
			moAMEngine = poAMEngine;
			moFrmMain = poFrmMain;

			btnOK.Text = moLabels.T_CreateUC;
			msMsgBoxTitle = moLabels.T_CreateGroup;
			moLblItemImage = moAMEngine.AppHandler.IconHandler.GetImage("archive_group_add", PritaNex.IconHandler.ImageSizes.Size24x24);

			SetupControls();

			// A positive count appends a suffix: with 2, the default name gains " (2)". Zero or
			// less leaves the name unchanged.
			if (piNextNewCount > 0)
				txtName.Text += " (" + piNextNewCount + ")";

			// The proposed name becomes the baseline, so if the user keeps it, FormClosing sees no
			// name change and skips the empty and duplicate checks.
			msPrevArchiveName = txtName.Text;
			RenviVik.Logging.TraceLeaveMethods(this, "");
			return ShowDialog(moFrmMain);
		} // ShowDialogCreate

		private void frmArchiveGroupCUDialog_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this, "");
			try
			{
				// Recomputed from the text rather than kept from TextChanged, so typing and then
				// restoring the original name counts as unchanged; null is treated as empty.
				mbNameChanged = !((txtName.Text ?? "") == (msPrevArchiveName ?? ""));

				// Only a Cancel close with edits asks for confirmation, and No keeps the dialog
				// open. A Cancel without edits takes the else branch, which still copies the texts
				// into the public fields.
				if (DialogResult == System.Windows.Forms.DialogResult.Cancel && (mbNameChanged | mbDescChanged))
				{
					if (DevComponents.DotNetBar.MessageBoxEx.Show(this, PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_CancelEditYN, msMsgBoxTitle, System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) == System.Windows.Forms.DialogResult.No)
					{
						e.Cancel = true;
						return;
					}
				}
				else
				{
					if (mbNameChanged)
					{
						bool bError = false;

						if (string.IsNullOrEmpty(txtName.Text))
						{
							DevComponents.DotNetBar.MessageBoxEx.Show(this, PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NameMustBeEntered, msMsgBoxTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation);
							bError = true;
						}
						else
						{
							auditDAO.Records.ArchivesRecord poArcRecordExists = moAMEngine.GetArchivesGroup(txtName.Text, IdParentGroup);

							if (poArcRecordExists != null)
							{
								// A found group whose name equals the starting name is not a
								// conflict; any other match, such as renaming A to an existing B
								// under the same parent, blocks the close.
								if (!((poArcRecordExists.Name ?? "") == (msPrevArchiveName ?? "")))
								{
									DevComponents.DotNetBar.MessageBoxEx.Show(this, string.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_NameExistsInGroup, txtName.Text), msMsgBoxTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation);
									bError = true;
								}
							}
						}

						if (bError)
						{
							// Reverts only to a non-blank starting name; otherwise the rejected
							// text stays in the box for correction.
							if (!string.IsNullOrWhiteSpace(msPrevArchiveName))
							{
								txtName.Text = msPrevArchiveName;
								ArchiveOrGroupName = msPrevArchiveName;
								// Setting txtName.Text above fires txtName_TextChanged, which sets
								// this flag to true again, so it has to be cleared afterwards.
								mbNameChanged = false;
							}
							txtName.Focus();
							e.Cancel = true;
							return;
						}
					}
					// OK wenn NumUp im Editmode gedrückt ist, den Focus verloren wurde aber keine Änderung am UINamen gemacht wurde.
					else if (!mbDescChanged && mbEditMode)
						DialogResult = System.Windows.Forms.DialogResult.Cancel;

					// Reached only when validation passes; the caller reads the confirmed values
					// from these fields after ShowDialog returns.
					ArchiveOrGroupName = txtName.Text;
					ArchiveOrGroupDescription = txtDescription.Text;
				}
			}
			catch (System.Exception ex)
			{
				// Messages starting with INF_ in any case are logged as info without the prefix
				// and shown through ErrorMsgDialog; every other exception is logged as an error
				// and passed to HandleException.
				if (ex.Message.Substring(0, 4).ToUpper() == "INF_")
				{
					moLogger.Info("FormClosing: {0}", ex.Message.Substring(4));
					moFrmMain.ErrorMsgDialog(moFrmMain, ex.Message);
				}
				else
				{
					moLogger.Error("FormClosing: {0}", ex);
					moFrmMain.HandleException(this, ex, false);
				}
			}
			RenviVik.Logging.TraceLeaveMethods(this, "");
		} // frmArchiveGroupCUDialog_FormClosing

		/// <summary>
		/// Also fires on programmatic assignments in SetupControls, ShowDialogCreate and the revert
		/// in FormClosing, which is why the flag is later cleared or recomputed. Any change
		/// re-enables OK and turns Close back into Cancel.
		/// </summary>
		private void txtName_TextChanged(object sender, System.EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this, "");
			try
			{
				mbNameChanged = true;
				btnCancel.Text = moLabels.T_Cancel;
				btnOK.Enabled = true;
			}
			catch (System.Exception ex)
			{
				moLogger.Error("txtName_TextChanged: {0}", ex);
				moFrmMain.HandleException(this, ex, false);
			}
			RenviVik.Logging.TraceLeaveMethods(this, "");
		} // txtName_TextChanged

		private void txtDescription_TextChanged(object sender, System.EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this, "");
			try
			{
				mbDescChanged = true;
				// Unlike the name, the description field is updated on every change, not only when
				// the dialog closes successfully.
				ArchiveOrGroupDescription = txtDescription.Text;
				btnCancel.Text = moLabels.T_Cancel;
				btnOK.Enabled = true;
			}
			catch (System.Exception ex)
			{
				moLogger.Error("txtDescription_TextChanged: {0}", ex);
				moFrmMain.HandleException(this, ex, false);
			}
			RenviVik.Logging.TraceLeaveMethods(this, "");
		} // txtDescription_TextChanged

		private void frmArchiveGroupCUDialog_Shown(object sender, System.EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this, "");
			try
			{
				// Edit mode starts in the description box and create mode in the name box.
				if (mbEditMode)
					AMEngine.Helper.GUIFunctions.SetFocus(txtDescription, false); // muss invertiert true/false sein!
				else
					AMEngine.Helper.GUIFunctions.SetFocus(txtName, true);
			}
			catch (System.Exception ex)
			{
				moLogger.Error("Shown: {0}", ex);
				moFrmMain.HandleException(this, ex, false);
			}
			RenviVik.Logging.TraceLeaveMethods(this, "");
		} // frmArchiveGroupCUDialog_Shown
	}
}
