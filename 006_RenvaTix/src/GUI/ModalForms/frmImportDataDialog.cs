/*
 * Drives a modal dialog that builds a values dataset from three chosen files: a bookings file, an
 * accounts-chart file and a position-calculation file. ShowImportDialog stores the engine, main
 * form and parent record, then SetupControls localizes the controls and restores the last-used
 * paths into each label's Tag, which is where every later step reads a path from. btnPrepare_Click
 * loads the accounts chart into a node tree, reads bookings into it with BuchungenEinlesen and
 * splitLine, loads the calculation plan and fills both preview trees. CheckInstallAvailability
 * then proposes a name, and btnInstallActionset_Click turns the calculation items into value
 * actions via CreateActionsRec and installs them through the engine.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using System.Collections.Generic;
using System.ComponentModel;
using NLog;
using DevComponents.Editors;
using DevComponents.Editors.DateTimeAdv;
using AccountingTree2;
using AuditData;
using auditDAO.Records;
using PritaNex;
using RenviVik;
using TorroBex;
using Handler = PritaNex.Handler;
using IconHandler = PritaNex.IconHandler;
using AEZip;
using System.IO;
using System.Text;
using AMEngine.Helper;
using AuditData.Merge.Series;
using AuditData.Merge.Actions;
using AuditData.DatastoreItems.ClassElements;
using System.Threading;
using System.Globalization;

namespace RenvaTix.GUI.ModalForms
{
	public partial class frmImportDataDialog
	{

		/// <summary>
		/// Set only by ShowImportDialog, yet read by almost every method including FormClosing, so
		/// the form has to be shown through ShowImportDialog.
		/// </summary>
		private AMEngine.Engine moAMEngine;
		private frmMain moFrmMain;
		/// <summary>
		/// Parent under which the dataset is looked up and installed; never null after
		/// ShowImportDialog, which replaces a null argument with a root record whose ID is
		/// Guid.Empty.
		/// </summary>
		private DatasetsRecord moParentDSR;
		/// <summary>
		/// Filled from the first line of the bookings file by BuchungenEinlesen and then passed to
		/// LoadCalculationPlan, so bookings must be read before the calculation plan is loaded.
		/// </summary>
		private string[] msBilanzkonten;
		/// <summary>
		/// True only after a complete preparation; choosing a new file resets it, and
		/// CheckInstallAvailability does nothing while it is false.
		/// </summary>
		private bool mbCalculationPerformed;
		/// <summary>
		/// Once the dataset name has been proposed from the booking year, later checks only test
		/// that the name box is not empty, so the user's edits to the name are kept.
		/// </summary>
		private bool mbFilenameGenerated;
		/// <summary>
		/// Carries the current first-level item name through the recursion in CreateActionsRec;
		/// each action built afterwards takes it as its target path.
		/// </summary>
		private string msActiontarget;
		/// <summary>
		/// Root of the calculation tree built in btnPrepare_Click and walked again when installing.
		/// </summary>
		private AccountingTree2.Item moRootCalculation;

		/// <summary>
		/// Parses booking values in German notation, so "1.234,56" is read as 1234.56.
		/// </summary>
		private readonly CultureInfo moCIde = CultureInfo.GetCultureInfo("de-DE");

		private readonly Logger moLogger = LogManager.GetCurrentClassLogger();

		/// <summary>
		/// Builds only the designer controls; everything that needs the engine is done later in
		/// ShowImportDialog.
		/// </summary>
		public frmImportDataDialog()
		{
			InitializeComponent();

		}

		#region "    Private methods"

		/// <summary>
		/// Setup the user interface
		/// </summary>
		/// <remarks></remarks>
		private void SetupControls()
		{
			RenviVik.Logging.TraceEnterMethods(this, "");
			// Restores the saved form settings; FormClosing stores them again with
			// SetFormSettings.
			moAMEngine.AppHandler.DynamicSettings.RestoreFormSettings(this);
			Text = moAMEngine.AppHandler.BrandingSettings.ApplicationName + " - " + Handler.LanguageHandler.AllText.Labels.T_InstallActionsetFromBookings;
			Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application");

			lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage("B_Import", IconHandler.ImageSizes.Size32x32);
			lblItem.Text = Handler.LanguageHandler.AllText.Labels.T_InstallActionsetFromBookings;

			// These captions are only defaults: TryGetLastFiles, called below, replaces a label's
			// text with the remembered file when that file still exists, so it has to run after
			// these assignments.
			lblBookingFile.Text = Handler.LanguageHandler.AllText.Labels.T_Bookings;
			lblBookingFile.Image = moAMEngine.AppHandler.IconHandler.GetImage("B", IconHandler.ImageSizes.Size16x16);
			lblAccountsChartFile.Text = Handler.LanguageHandler.AllText.Labels.T_AccountingChart;
			lblAccountsChartFile.Image = moAMEngine.AppHandler.IconHandler.GetImage("K", IconHandler.ImageSizes.Size16x16);
			lblCalcFile.Text = Handler.LanguageHandler.AllText.Labels.T_PositionCalculations;
			lblCalcFile.Image = moAMEngine.AppHandler.IconHandler.GetImage("P", IconHandler.ImageSizes.Size16x16);
			btnSelectBookingFile.Image = moAMEngine.AppHandler.IconHandler.GetImage("folder", IconHandler.ImageSizes.Size16x16);
			btnSelectAccountsChartFile.Image = moAMEngine.AppHandler.IconHandler.GetImage("folder", IconHandler.ImageSizes.Size16x16);
			btnSelectCalcFile.Image = moAMEngine.AppHandler.IconHandler.GetImage("folder", IconHandler.ImageSizes.Size16x16);
			
			// get the files from last time
			TryGetLastFiles();

			btnPrepare.Text = Handler.LanguageHandler.AllText.Messages.Informations.T_PrepareUC;
			btnPrepare.Image = moAMEngine.AppHandler.IconHandler.GetImage("assessment_activated", IconHandler.ImageSizes.Size16x16);

			GroupPanel1.Text = Handler.LanguageHandler.AllText.Labels.T_ImportFiles;

			GroupPanel2.Text = Handler.LanguageHandler.AllText.Labels.T_Preview;

			GroupPanel3.Text = Handler.LanguageHandler.AllText.Labels.T_Dataset;

			ASImage.Image = moAMEngine.AppHandler.IconHandler.GetImage("variable", IconHandler.ImageSizes.Size24x24);
			lblASName.Text = Handler.LanguageHandler.AllText.Labels.T_Name + ":";
			lblASDescription.Text = Handler.LanguageHandler.AllText.Labels.T_Description + ":";

			btnInstallActionset.Text = Handler.LanguageHandler.AllText.Labels.T_InstallUC;
			btnClose.Text = Handler.LanguageHandler.AllText.Labels.T_Close;
			tiKonten.Image = moAMEngine.AppHandler.IconHandler.GetImage("K", IconHandler.ImageSizes.Size16x16);
			tiKonten.Text = Handler.LanguageHandler.AllText.Labels.T_AccountingChart;
			tiPositionen.Image = moAMEngine.AppHandler.IconHandler.GetImage("P", IconHandler.ImageSizes.Size16x16);
			tiPositionen.Text = Handler.LanguageHandler.AllText.Labels.T_Positions;

			RenviVik.Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// try to get the files from last time usage
		/// </summary>
		private void TryGetLastFiles()
		{
			RenviVik.Logging.TraceEnterMethods(this, "");
			// Each of the three files is restored from a stored folder and a stored file name;
			// Tag, tooltip and label text are set only when the combined path exists, so a moved
			// or deleted file leaves the caption in place and Tag null.
			string lsPath = moAMEngine.AppHandler.DynamicSettings.RestoreStringValue("BookingsFilePath", "");
			string lsFile = moAMEngine.AppHandler.DynamicSettings.RestoreStringValue("LastBookingsFile", "");
			string lsFullPath = System.IO.Path.Combine(lsPath, lsFile);
			if (System.IO.File.Exists(lsFullPath))
			{
				lblBookingFile.Text = lsFile + " - " + lsPath;
				lblBookingFile.Tag = lsFullPath;
				btnSelectBookingFile.Tooltip = lsFullPath;
			}

			lsPath = moAMEngine.AppHandler.DynamicSettings.RestoreStringValue("AccountsChartsFilePath", "");
			lsFile = moAMEngine.AppHandler.DynamicSettings.RestoreStringValue("LastAccountsChartFile", "");
			lsFullPath = System.IO.Path.Combine(lsPath, lsFile);
			if (System.IO.File.Exists(lsFullPath))
			{
				lblAccountsChartFile.Text = lsFile + " - " + lsPath;
				lblAccountsChartFile.Tag = lsFullPath;
				btnSelectAccountsChartFile.Tooltip = lsFullPath;
			}
	
			lsPath = moAMEngine.AppHandler.DynamicSettings.RestoreStringValue("CalculationsFilePath", "");
			lsFile = moAMEngine.AppHandler.DynamicSettings.RestoreStringValue("LastCalculationsFile", "");
			lsFullPath = System.IO.Path.Combine(lsPath, lsFile);
			if (System.IO.File.Exists(lsFullPath))
			{
				lblCalcFile.Text = lsFile + " - " + lsPath;
				lblCalcFile.Tag = lsFullPath;
				btnSelectCalcFile.Tooltip = lsFullPath;
			}

			// Enables preparation at once when all three remembered files were found.
			CheckPreparationAvailability();

			RenviVik.Logging.TraceLeaveMethods(this, "");
		}

		public DialogResult ShowImportDialog(AMEngine.Engine poAMEngine, frmMain poFrmMain, DatasetsRecord poParentDSR)
		{
			RenviVik.Logging.TraceEnterMethods(this, "");
			Cursor.Current = Cursors.WaitCursor;

			// The engine and main form must be stored before SetupControls runs, because it reads
			// both.
			moAMEngine = poAMEngine;
			moFrmMain = poFrmMain;
			// A null parent means the root level; it is replaced by a record named as the root
			// element with Guid.Empty as ID, so later code always has a record to read.
			if (poParentDSR == null)
			{
				moParentDSR = new DatasetsRecord();
				moParentDSR.ID = System.Guid.Empty;
				moParentDSR.Name = Handler.LanguageHandler.AllText.Labels.T_RootElement;
			}
			else
			{
				moParentDSR = poParentDSR;
			}

			SetupControls();

			Cursor.Current = Cursors.Default;
			RenviVik.Logging.TraceLeaveMethods(this, "");
			// Blocks until the dialog closes, with the main form as owner.
			return ShowDialog(moFrmMain);

		}

		/// <summary>
		/// check if the generate button can be enabled
		/// </summary>
		private void CheckPreparationAvailability()
		{
			
			RenviVik.Logging.TraceEnterMethods(this, "");
			// Starts disabled so that any missing or vanished file leaves preparation off.
			btnPrepare.Enabled = false;
	
			if (this.lblBookingFile.Tag != null && this.lblAccountsChartFile.Tag != null && this.lblCalcFile.Tag != null)
			{
				// All three Tags must be set and each file must still exist right now; a file
				// deleted since it was chosen turns the button off again.
				btnPrepare.Enabled = System.IO.File.Exists(lblBookingFile.Tag.ToString()) && System.IO.File.Exists(lblAccountsChartFile.Tag.ToString()) && System.IO.File.Exists(lblCalcFile.Tag.ToString());
			}

			RenviVik.Logging.TraceLeaveMethods(this, "");
		}


		/// <summary>
		/// choose another file
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		/// <remarks></remarks>
		private void btnSelectFile_Click(object sender, System.EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this, "");
			try
			{
				var oDlg = new OpenFileDialog();
				string lsPath = "";
				// One handler serves all three select buttons and branches on the control's Name,
				// so a button renamed in the designer matches neither switch and its dialog opens
				// without a filter.
				switch (((Control)sender).Name)
				{
					case "btnSelectBookingFile":
						oDlg.Filter = Handler.LanguageHandler.AllText.Labels.T_Bookings + "|*." + moAMEngine.AppHandler.BrandingSettings.BookingFileExtension;
						lsPath = moAMEngine.AppHandler.DynamicSettings.RestoreStringValue("BookingsFilePath", "");
						if (System.IO.Directory.Exists(lsPath))
						{
							oDlg.InitialDirectory = lsPath;
						}
						else
						{
							moAMEngine.AppHandler.DynamicSettings.SetStringValue("BookingsFilePath", "");
						}
						break;
					case "btnSelectAccountsChartFile":
						oDlg.Filter = Handler.LanguageHandler.AllText.Labels.T_AccountingCharts + "|*." + moAMEngine.AppHandler.BrandingSettings.AccountsChartFileExtension;
						lsPath = moAMEngine.AppHandler.DynamicSettings.RestoreStringValue("AccountsChartsFilePath", "");
						// The accounts-chart dialog starts in the calculations folder when that is
						// stored and exists, otherwise in its own folder; a stored folder that no
						// longer exists is reset to an empty string.
						string lsPathCalc = moAMEngine.AppHandler.DynamicSettings.RestoreStringValue("CalculationsFilePath", "");
						if (!string.IsNullOrEmpty(lsPathCalc.Trim()) && System.IO.Directory.Exists(lsPathCalc))
						{
							oDlg.InitialDirectory = lsPathCalc;
						}
						else if (System.IO.Directory.Exists(lsPath))
						{
							oDlg.InitialDirectory = lsPath;
						}
						else
						{
							moAMEngine.AppHandler.DynamicSettings.SetStringValue("AccountsChartsFilePath", "");
						}
						break;
					case "btnSelectCalcFile":
						oDlg.Filter = Handler.LanguageHandler.AllText.Labels.T_PositionCalculations + "|*." + moAMEngine.AppHandler.BrandingSettings.CalcFileExtension;
						lsPath = moAMEngine.AppHandler.DynamicSettings.RestoreStringValue("CalculationsFilePath", "");
						// Mirrors the accounts-chart case: the accounts-chart folder is tried
						// first, then the calculations folder.
						string lsPathAccountsChart = moAMEngine.AppHandler.DynamicSettings.RestoreStringValue("AccountsChartsFilePath", "");
						if (!string.IsNullOrEmpty(lsPathAccountsChart.Trim()) && System.IO.Directory.Exists(lsPathAccountsChart))
						{
							oDlg.InitialDirectory = lsPathAccountsChart;
						}
						else if (System.IO.Directory.Exists(lsPath))
						{
							oDlg.InitialDirectory = lsPath;
						}
						else
						{
							moAMEngine.AppHandler.DynamicSettings.SetStringValue("CalculationsFilePath", "");
						}
						break;
				}

				// Cancelling the file dialog leaves every label, Tag and stored setting unchanged.
				if (oDlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
				{
					// Any newly chosen file invalidates the earlier preview, so the result flag
					// and both trees are cleared before the Tag changes.
					mbCalculationPerformed = false;
					ClearForm();

					string lsFilename = oDlg.FileName;
					switch (((Control)sender).Name)
					{
						case "btnSelectBookingFile":
							lblBookingFile.Tag = lsFilename;
							lblBookingFile.Text = System.IO.Path.GetFileName(lsFilename) + " - " + System.IO.Path.GetDirectoryName(lsFilename);
							// Folder and file name are stored separately; TryGetLastFiles combines
							// them again the next time the dialog opens.
							moAMEngine.AppHandler.DynamicSettings.SetStringValue("BookingsFilePath", System.IO.Path.GetDirectoryName(lsFilename));
							moAMEngine.AppHandler.DynamicSettings.SetStringValue("LastBookingsFile", System.IO.Path.GetFileName(lsFilename));
							btnSelectBookingFile.Tooltip = lsFilename;
							CheckPreparationAvailability();
							break;
						case "btnSelectAccountsChartFile":
							lblAccountsChartFile.Tag = lsFilename;
							lblAccountsChartFile.Text = System.IO.Path.GetFileName(lsFilename) + " - " + System.IO.Path.GetDirectoryName(lsFilename);
							moAMEngine.AppHandler.DynamicSettings.SetStringValue("AccountsChartsFilePath", System.IO.Path.GetDirectoryName(lsFilename));
							moAMEngine.AppHandler.DynamicSettings.SetStringValue("LastAccountsChartFile", System.IO.Path.GetFileName(lsFilename));
							btnSelectAccountsChartFile.Tooltip = lsFilename;
							CheckPreparationAvailability();
							break;
						case "btnSelectCalcFile":
							lblCalcFile.Tag = lsFilename;
							lblCalcFile.Text = System.IO.Path.GetFileName(lsFilename) + " - " + System.IO.Path.GetDirectoryName(lsFilename);
							moAMEngine.AppHandler.DynamicSettings.SetStringValue("CalculationsFilePath", System.IO.Path.GetDirectoryName(lsFilename));
							moAMEngine.AppHandler.DynamicSettings.SetStringValue("LastCalculationsFile", System.IO.Path.GetFileName(lsFilename));
							btnSelectCalcFile.Tooltip = lsFilename;
							CheckPreparationAvailability();
							break;
					}

				}
			}
			catch (Exception ex)
			{
				// Errors are logged with the button name and handed to the main form; the dialog
				// stays open.
				moLogger.Error("{0}_Click: {1}", ((Control)sender).Name, ex);
				moFrmMain.HandleException(this, ex);
			}
			RenviVik.Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// clear the prepared data from the form
		/// </summary>
		private void ClearForm()
		{
			RenviVik.Logging.TraceEnterMethods(this, "");
			// Returns the form to its state before preparation: name and description hidden, name
			// box emptied and disabled, install disabled, and both preview trees without nodes or
			// columns.
			tbASName.Visible = false;
			tbASDescription.Visible = false;
			btnInstallActionset.Enabled = false;
			AdvKP.Nodes.Clear();
			AdvKP.Columns.Clear();
			advPositions.Nodes.Clear();
			advPositions.Columns.Clear();
			tbASName.Text = "";
			tbASName.Enabled = false;
			// Forces a repaint at once so the cleared trees show before the long-running work that
			// follows blocks the UI thread.
			Update();

			RenviVik.Logging.TraceLeaveMethods(this, "");

		}


		/// <summary>
		/// Form is closing
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		/// <remarks></remarks>
		private void frmImportDataDialog_FormClosing(object sender, FormClosingEventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this, "");

			try
			{
				// The install button carries DialogResult.OK, which starts closing the form;
				// cancelling here keeps the dialog open after that button whatever its outcome, so
				// only the Cancel path closes it.
				if (DialogResult == System.Windows.Forms.DialogResult.OK)
				{
					e.Cancel = true;
				}

				// Runs on every close attempt, the cancelled ones included, storing the current
				// form settings.
				moAMEngine.AppHandler.DynamicSettings.SetFormSettings(this);
			}
			catch (Exception ex)
			{
				moLogger.Error(ex, "FormClosing: {0}", ex.Message);
				moFrmMain.HandleException(this, ex);
			}
			RenviVik.Logging.TraceLeaveMethods(this, "");

		}


		/// <summary>
		/// prepare the bookings
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		/// <remarks></remarks>
		private void btnPrepare_Click(object sender, System.EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this, "");

			try
			{
				Cursor.Current = Cursors.WaitCursor;
				Handler.ShowProgress(Handler.LanguageHandler.AllText.Labels.T_PrepareInstallation, "", true, 24, this);
				Handler.NextProgressStep(Handler.LanguageHandler.AllText.Messages.Informations.T_GetAccountingChart + "...");

				// The old preview is cleared before loading; if reading the bookings fails it is
				// cleared again so no half-filled tree remains.
				ClearForm();
				
				AccountingTree2.Node oATRootNode = new AccountingTree2.Node("*", Handler.LanguageHandler.AllText.Labels.T_CalculationPlanRootNodeName, "", null);
				// The accounts chart is loaded into a fresh root node, which BuchungenEinlesen
				// then fills with booking values.
				Accounting.LoadAggregationPlan(oATRootNode, lblAccountsChartFile.Tag.ToString());

				// The line count, header lines included, sizes the progress reporting inside
				// BuchungenEinlesen.
				long bookingCount = FileFunctions.FileLineCount(lblBookingFile.Tag.ToString());
				if (!BuchungenEinlesen(oATRootNode, lblBookingFile.Tag.ToString(), (int)bookingCount))
				{
					ClearForm();
					return;
				}

				Handler.NextProgressStep(Handler.LanguageHandler.AllText.Messages.Informations.T_ProvideAccountingChart + "...");
				Accounting.FillNodeTreeview(AdvKP, oATRootNode, true);

				Handler.NextProgressStep(Handler.LanguageHandler.AllText.Messages.Informations.T_ReadCalculation + "...");
				moRootCalculation = new AccountingTree2.Item("*", Handler.LanguageHandler.AllText.Labels.T_CalculationPLanRootItemName, "", "", null);
				// Uses msBilanzkonten, which only BuchungenEinlesen sets from the first bookings
				// line, so this step must come after the bookings are read.
				Accounting.LoadCalculationPlan(moRootCalculation, oATRootNode, lblCalcFile.Tag.ToString(), msBilanzkonten);

				Handler.NextProgressStep(Handler.LanguageHandler.AllText.Messages.Informations.T_ProvideCalculation + "...");
				Accounting.FillItemTreeview(advPositions, moRootCalculation, true);

				Handler.NextProgressStep(Handler.LanguageHandler.AllText.Messages.Informations.T_ProvideCalculation + "...");

				//collect garbage
				oATRootNode = null;

				// Marks a complete preparation and forces a fresh name proposal from the booking
				// year.
				mbCalculationPerformed = true;
				mbFilenameGenerated = false;
				Thread.Sleep(500);
				CheckInstallAvailability();
			}
			catch (Exception ex)
			{
				moLogger.Error("btnPrepare_Click: {0}", ex);
				moFrmMain.HandleException(this, ex);
			}
			finally
			{
				// The progress window is closed on every path; BuchungenEinlesen may already have
				// closed it before showing its error dialog.
				Handler.CloseProgress();
				Cursor.Current = Cursors.Default;
			}
			
		RenviVik.Logging.TraceLeaveMethods(this, "");

		}

		private bool BuchungenEinlesen(AccountingTree2.Node poATRootNode, string psFilename, int piBookingCount)
		{
			RenviVik.Logging.TraceEnterMethods(this, "");
			// Becomes false at the first line that cannot be processed; lines before it have
			// already been imported into the node tree.
			bool lbRetVal = true;
			// The default encoding applies only when the file has no byte order mark.
			var oStreamreader = new StreamReader(psFilename, System.Text.Encoding.Default, true);
				string lsLine;
				string lsTemp;
				string lsCRealname;
				string lsWert;
				long lnLineNumber = 0;
				string lsHHYear;

				// Column positions come from the header line; a column missing there stays -1, so
				// the first data line throws and is reported as a corrupt file.
				int liValueIndex = -1;
				int liHHYearIndex = -1;
				int liKontoIndex = -1;
				int liVortragIndex = -1;
				int liAbschlussIndex = -1;
				long bookingCounter = 0;
				// Reports progress about twenty times: 1000 lines give a step every 50 lines,
				// while 10 lines round 0.5 down to 0 and Math.Max raises that to 1, so every line
				// reports.
				long iReportAtCount = Math.Max(1L, (long)Math.Round((piBookingCount / 20.0)));

				// Formats counts with a dot as group separator and no decimals, so 12345 is shown
				// as "12.345".
				NumberFormatInfo oNMIDE = new NumberFormatInfo();
				oNMIDE.NumberDecimalDigits = 0;
				oNMIDE.NumberGroupSeparator = ".";
				string lsPicount = piBookingCount.ToString("N", oNMIDE);

				while (!oStreamreader.EndOfStream)
				{
					try
					{
						// Counts every line read, headers and empty lines included.
						bookingCounter += 1;
						if (bookingCounter % iReportAtCount == 0)
						{
							string lsPcounter = bookingCounter.ToString("N", oNMIDE);
							Thread.Sleep(5);
							// Lets the progress window repaint during the otherwise blocking read.
							Application.DoEvents();
							Handler.NextProgressStep(string.Format(Handler.LanguageHandler.AllText.Messages.Informations.T2_BookingCounter, lsPcounter, lsPicount));
						}

						lsLine = oStreamreader.ReadLine().Trim();

						lsCRealname = "";
						lsWert = "";
						lsTemp = "";

						if (lnLineNumber == 0)
						{
							//erste Zeile mit Abschlusskonten 
							msBilanzkonten = lsLine.Split(';')[3].Split(':')[1].Split(',');
						}
						else if (lnLineNumber == 1)
						{
							//zweite Zeile mit Spaltenüberschriften
							string[] lsColumns = lsLine.Split(';');
							// Header names are compared upper-cased, so case does not matter; a
							// repeated header keeps its last position.
							int iCnt = 0;
							foreach (string sItem in lsColumns)
							{
								if (sItem.ToUpper() == "WERT")
								{
									liValueIndex = iCnt;
								}
								else if (sItem.ToUpper() == "HAUSHALTSJAHR")
								{
									liHHYearIndex = iCnt;
								}
								else if (sItem.ToUpper() == "KONTO")
								{
									liKontoIndex = iCnt;
								}
								else if (sItem.ToUpper() == "VORTRAG")
								{
									liVortragIndex = iCnt;
								}
								else if (sItem.ToUpper() == "ABSCHLUSSBUCHUNG")
								{
									liAbschlussIndex = iCnt;
								}
								iCnt += 1;
							}
						}
						else if (!string.IsNullOrEmpty(lsLine))
						{

							// Data lines go through splitLine, which ignores semicolons inside
							// double quotes; empty lines are skipped but still advance
							// lnLineNumber.
							string[] splittedLine = splitLine(lsLine);
							lsHHYear = splittedLine[liHHYearIndex].Trim();
							lsCRealname = splittedLine[liKontoIndex];
							lsWert = splittedLine[liValueIndex].Trim();
							lsTemp = splittedLine[liVortragIndex].Trim();

							string lsIsAbschluss = splittedLine[liAbschlussIndex].Trim();
							bool bTest;
							List<string> oRules = new List<string>();
							// A rule is added only when the field parses as the boolean true, such
							// as "True" or "true"; any other text, "1" included, adds nothing.
							if (bool.TryParse(lsTemp, out bTest))
							{
								if (bTest)
								{
									oRules.Add("VORTRAG");
								}
							}
							if (bool.TryParse(lsIsAbschluss, out bTest))
							{
								if (bTest)
								{
									oRules.Add("ABSCHLUSS");
								}
							}

							// The account number becomes a namespace below the root node, and the
							// value is added there for the year column; the parsed value is passed
							// as both numeric arguments.
							string lsNS = AccountingTree2.Accounting.BuildNSFromAccountNumber(lsCRealname, poATRootNode.NamespacePart);
							poATRootNode.ImportValue(lsNS, lsHHYear, decimal.Parse(lsWert, moCIde), oRules.ToArray(), decimal.Parse(lsWert, moCIde));

						}
						lnLineNumber += 1;

					}
					catch (Exception ex)
					{
						moLogger.Error("BuchungenEinlesen: {0}", ex);
						lbRetVal = false;
						Handler.CloseProgress();
						// lnLineNumber is zero-based and has not yet advanced for the failing
						// line, so adding one reports that line's 1-based number.
						string lErrTxt = string.Format(Handler.LanguageHandler.AllText.Messages.Errors.T2_BookingsFileCorrupt, Path.GetFileName(lblBookingFile.Tag.ToString()), (lnLineNumber + 1).ToString());
						moFrmMain.ErrorMsgDialog(this, lErrTxt + Environment.NewLine + Environment.NewLine + "[" + ex.Message + "]");
						// Stops at the first error; the reader is still closed after the loop.
						break;
					}
				}
				oStreamreader.Close();

				RenviVik.Logging.TraceLeaveMethods(this, "");
			return lbRetVal;
		}

		private string[] splitLine(string lsLine)
		{
			// Always returns 23 fields. Positions of semicolons outside quotes are collected
			// between a leading -1 and the line length, and each field is the text between
			// neighbouring positions, quotes kept. For a;"b;c";d the positions are -1, 1, 7, 9,
			// giving a, "b;c" and d; the fourth field then needs a position that is not in the
			// list and throws, so a line needs at least 22 separators. Separators beyond the 22nd
			// are ignored.
			string[] splittedLine = new string[23];
			char[] chars = lsLine.ToCharArray();
			List<int> arrPos = new List<int>(){ -1 };
			
			// find semi-colon outside the ""-chars
			bool bInQuote = false;
			for(int i = 0; i <= lsLine.Length - 1; i++)
			{
				// Each quote toggles the in-quote state, so a semicolon between a pair of quotes
				// never splits the line.
				if (chars[i] == ';' & !bInQuote)
				{
					arrPos.Add(i);
				}
				else if (chars[i] == '"')
				{
					if (bInQuote)
					{
						bInQuote = false;
					}
					else
					{
						bInQuote = true;
					}
				}
			}
			arrPos.Add(lsLine.Length);
			for(int i = 1; i <= 23; i++)
			{
				int cnt = arrPos[i] - arrPos[i - 1] - 1;
				// Adjacent separators give a count of 0 and so an empty field, never null.
				if (cnt > 0)
				{
					splittedLine[i - 1] = lsLine.Substring(arrPos[i - 1] + 1, cnt);
				}
				else
				{
					splittedLine[i - 1] = "";
				}
			}

			return splittedLine;
		}


		private void CheckInstallAvailability()
		{
			RenviVik.Logging.TraceEnterMethods(this, "");

			// Does nothing until a preparation has completed.
			if (mbCalculationPerformed)
			{
				tbASName.Visible = true;
				// An empty positions tree, or more than four cells in the first node, puts a
				// message into the name box instead of a name; install stays disabled because
				// ClearForm turned it off.
				if (advPositions.Nodes.Count == 0)
				{
					tbASName.Text = Handler.LanguageHandler.AllText.Messages.Informations.T_BookingsDatasetEmpty;
				}
				else if (advPositions.Nodes[0].Cells.Count > 4)
				{
					tbASName.Text = Handler.LanguageHandler.AllText.Messages.Errors.T_BookingsContainDataOverOneYear;
				}
				else
				{
					// get the first booking-year
					if (!mbFilenameGenerated)
					{
						// Scans at most six lines (i from 0 to 5) for one whose first four
						// characters parse as an integer; a line beginning 1234 gives the name
						// "<label>_1234".
						StreamReader oStreamreader = System.IO.File.OpenText(lblBookingFile.Tag.ToString());
						string lsLine;

						for (int i = 0; i <= 5; i++)
						{
							if (oStreamreader.Peek() == -1)
							{
								break;
							}
							lsLine = oStreamreader.ReadLine();
							int iDummy;
							if (Int32.TryParse(lsLine.Substring(0, 4), out iDummy))
							{
								tbASName.Enabled = true;
								tbASName.Text = Handler.LanguageHandler.AllText.Labels.T_BookingsDatasetRootPoint + "_" + lsLine.Substring(0, 4);
								tbASName.Focus();
								// A found year enables the name box, the description and
								// installing, and marks the name as generated.
								mbFilenameGenerated = true;
								btnInstallActionset.Enabled = true;
								tbASDescription.Visible = true;
								break;
							}
						}
						oStreamreader.Close();
						// The description box serves as the found flag: if it is still hidden, no
						// year was found and the error text goes into the name box.
						if (!tbASDescription.Visible)
						{
							tbASName.Text = Handler.LanguageHandler.AllText.Messages.Errors.T_BookingsRetrieveBookingYearError;
						}
						else
						{
							tbASName.Focus();
							// Sends End so the caret sits after the proposed name and typing
							// appends to it.
							SendKeys.Send("{END}");
							tbASName.Focus();
							SendKeys.Send("{END}");
						}
					}
					else
					{
						// After the name has been generated, each check enables install only while
						// the name is non-empty.
						btnInstallActionset.Enabled = tbASName.Text.Length > 0;
					}
				}

			}
			RenviVik.Logging.TraceLeaveMethods(this, "");
		}

		/// <summary>
		/// install the actionset to database
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		/// <remarks></remarks>
		private void btnInstallActionset_Click(object sender, System.EventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this, "");
			Cursor.Current = Cursors.WaitCursor;
			try
			{
				//create the valueSeries
				var oVSer = new ValuesSeries();
				// Name and description come straight from the text boxes; the name is also the key
				// for the existing-dataset lookup below.
				oVSer.Name = tbASName.Text;
				oVSer.Description = tbASDescription.Text;
				oVSer.SourcePath = "";
				oVSer.DatasetRootPoint = Handler.LanguageHandler.AllText.Labels.T_BookingsDatasetRootPoint;

				var oNode = advPositions.FindNodeByText("*");
				string lsTaskname = Handler.LanguageHandler.AllText.Labels.T_InstallActionsetFromBookings;

				DateTime dnow = DateTime.Now;
				//--Aufgrund der Position, Aktion erstellen
				foreach (Item oBaseItem in moRootCalculation.Items)
				{
					// Top-level calculation items are visited as first level, so they set the
					// action target but produce no action themselves.
					CreateActionsRec(oVSer, oBaseItem, dnow, true);
				}


				oVSer.RepetitionAnswersOnly = false;

				//write the reportdataset to xml
				string lsFilePath = System.IO.Path.Combine(moAMEngine.AppHandler.SystemSettings.ResolvedApplicationTempDir, "AStmp.aed");
				// The serialized series is written to a fixed temp file, replacing any earlier
				// one, and installed from that path.
				var ostrm = new StreamWriter(lsFilePath, false);
				ostrm.Write(StringFunctions.ObjectToString(oVSer));
				ostrm.Close();

				bool lbInstallIt = true;
				Guid nParentId = Guid.Empty;
				// ShowImportDialog always provides a record, so at root level this yields
				// Guid.Empty.
				if (moParentDSR != null)
				{
					nParentId = moParentDSR.ID;
				}

				//first test if dataliste already exists
				DatasetsRecord oDSR = moAMEngine.DAOReadDataset(oVSer.Name, nParentId, moAMEngine.AppHandler.BrandingSettings.ValueSetFileExtension, false);

				DateTime oDate = new DateTime();
				string oUser = "";
				bool bOverwrite = false;
				// A dataset with this name under the same parent blocks installing unless the user
				// agrees to replace it; its ID, creation date and creator are then passed to the
				// install call.
				if (oDSR != null)
				{
					lbInstallIt = false;

					oDate = oDSR.CreateDate;
					oUser = oDSR.CreatedBy;

					string txtParentName = "";
					if (moParentDSR == null)
					{
						txtParentName = Handler.LanguageHandler.AllText.Labels.T_RootElement;
					}
					else
					{
						txtParentName = moParentDSR.Name;
					}
					string lsDescr = string.Format(Handler.LanguageHandler.AllText.Messages.Informations.T3_DatasetExists, Handler.LanguageHandler.AllText.Labels.T_Values, oVSer.Name, txtParentName);
					lsDescr += Environment.NewLine + Environment.NewLine + Handler.LanguageHandler.AllText.Messages.Questions.T_ReplaceDatasetYN;

					if (DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, lsDescr, Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == System.Windows.Forms.DialogResult.Yes)
					{
						//overwrite
						//don't rename the dataset!!
						lbInstallIt = true;
						bOverwrite = true;
					}
					else
					{
						// Declining installs nothing and returns focus to the name box so another
						// name can be entered.
						tbASName.Focus();
					}
				}

				if (lbInstallIt)
				{
					int valueActionCounter = 0;
					if (oVSer.Actions != null)
					{
						// The action count is passed to the install call; a null action list
						// counts as 0.
						valueActionCounter = oVSer.Actions.Count;
					}

					moAMEngine.InstallValueSetFromFile(lsFilePath, oVSer.Name, oVSer.Description, oVSer.DatasetRootPoint, Handler.LanguageHandler.AllText.Labels.T_Bookings, valueActionCounter, bOverwrite, oDSR == null ? Guid.Empty : oDSR.ID, oDate, oUser, nParentId);

					// Refreshes the main form's dataset list for the new name before the
					// confirmation is shown.
					moFrmMain.ReloadDatasets(oVSer.Name, nParentId, ServiceInterchanger.Interchangers.Net.Complex.BaseInterchangerComplex.DatasetContentType.Values);

					if (bOverwrite)
					{
						DevComponents.DotNetBar.MessageBoxEx.Show(this, string.Format(Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetReplaced, oVSer.Name), Handler.LanguageHandler.AllText.Labels.T_InstallActionsetFromBookings, MessageBoxButtons.OK, MessageBoxIcon.Information);
					}
					else
					{
						DevComponents.DotNetBar.MessageBoxEx.Show(this, string.Format(Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetInstalled, oVSer.Name), Handler.LanguageHandler.AllText.Labels.T_InstallActionsetFromBookings, MessageBoxButtons.OK, MessageBoxIcon.Information);
					}
				}

				Cursor.Current = Cursors.Default;
			}
			catch (Exception ex)
			{
				moLogger.Error("btnInstallActionset_Click: {0}", ex);
				moFrmMain.HandleException(this, ex);
			}
			RenviVik.Logging.TraceLeaveMethods(this, "");
		}


		/// <summary>
		/// generate Value-Actions from Values
		/// </summary>
		/// <param name="poVS"></param>
		/// <param name="poItem"></param>
		/// <param name="poDTNow"></param>
		/// <param name="pbIsFirstLevel"></param>
		/// <remarks></remarks>
		private void CreateActionsRec(ValuesSeries poVS, Item poItem, DateTime poDTNow, bool pbIsFirstLevel = false)
		{
			RenviVik.Logging.TraceEnterMethods(this, "");
			// First-level items only update msActiontarget, and only when their NamespacePart is
			// one character long; otherwise their descendants keep the previous target.
			if (pbIsFirstLevel)
			{
				//avoid that fixed values are within the first level
				if (poItem.NamespacePart.Length == 1)
				{
					this.msActiontarget = poItem.Name;
				}
			}
			else
			{
				// The action name is the item's namespace without the root prefix, followed by the
				// item name: NamespacePart.Length + 2 characters are dropped, three for a
				// one-character root part.
				string lsName = poItem.GetNamespace().Substring(moRootCalculation.NamespacePart.Length + 2) + " " + poItem.Name;
				object value;
				// The value is the first calculation rounded to two decimals, for example 12.3456
				// to 12.35, or 0 when the item has none.
				if (poItem.Calculations.Count > 0)
				{
					value = System.Math.Round(poItem.Calculations[0].Value, 2);
				}
				else
				{
					value = 0;
				}
				var oVA = poVS.CreateActionFromValue<NumericVariableItem>(lsName, "", value, poItem.Expression, false, poDTNow, moAMEngine.CurrentWinUser);
				oVA.ActionTargetPath = msActiontarget;
				poVS.Actions.Add(oVA);
			}

			// Recursion is depth-first, so a parent's action is added before those of its
			// children, in tree order.
			foreach (Item oItem in poItem.Items)
			{
				CreateActionsRec(poVS, oItem, poDTNow);
			}
			RenviVik.Logging.TraceLeaveMethods(this, "");
		}

		#endregion

		/// <summary>
		/// Each key release re-runs the name check, which turns the install button on or off by
		/// name length.
		/// </summary>
		private void tbASName_KeyUp(object sender, KeyEventArgs e)
		{
			RenviVik.Logging.TraceEnterMethods(this, "");

			try
			{
				CheckInstallAvailability();
			}
			catch (Exception ex)
			{
				moLogger.Error("tbASName_KeyUp: {0}", ex);
				moFrmMain.HandleException(this, ex);
			}
			RenviVik.Logging.TraceLeaveMethods(this, "");
		}
	}

}
