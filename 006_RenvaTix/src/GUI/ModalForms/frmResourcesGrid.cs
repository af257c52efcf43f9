/*
 * Shows a modal yearly absence planner: one row per active user, three frozen columns for type
 * icon, name and daily base hours, then one column per day of the chosen year plus the following
 * January, and a footer row with the hours still available each day. ShowEditDialog takes a named
 * lock that a timer keeps refreshing, resolves the state and calls SetupForm, which rebuilds
 * columns and rows from the engine; FormClosing saves the window settings and releases the lock.
 * Setting, clearing and pasting absences write to the engine at once and then rebuild or patch the
 * footer. Each absence cell's Tag holds an object array with its UserAbsencesRecord and its
 * tooltip provider, which two delay timers use to show and hide cell tooltips.
 */
#region NameSpaces

using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Drawing;
using RenviVik;
using PritaNex;
using AMEngine;
using auditDAO;
using auditDAO.Records;
using DevComponents.DotNetBar.SuperGrid;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using DevComponents.Editors;
using NLog;
using static RenvaTix.GUI.GUIStaticMethods;

#endregion NameSpaces

namespace RenvaTix.GUI.ModalForms
{
  public partial class FrmResourcesGrid : System.Windows.Forms.Form
  {
    #region Properties

    /// <summary>
    /// Shared by all handlers: each catch block logs here first and then passes the exception on to
    /// the main form's HandleException.
    /// </summary>
    private static readonly Logger moLogger = LogManager.GetCurrentClassLogger();

    #endregion Properties
    #region Fields

    /// <summary>
    /// Reference date for the today marker and the displayed year. ShowEditDialog overwrites all
    /// three from the startup date; afterwards only miYear changes, following the starting-year
    /// combo box, while month and day keep marking the startup day.
    /// </summary>
    private int miYear = DateTime.Now.Year;
    private int miMonth = DateTime.Now.Month;
    private int miDay = DateTime.Now.Day;
    /// <summary>
    /// Empty until ShowEditDialog fills it from SelectState. The two characters after its first '('
    /// are parsed with Enum.Parse into eBL, both for the holiday lookup in every month and for the
    /// main form's vacation code.
    /// </summary>
    private string msState = "";

    /// <summary>
    /// Count of leading fixed columns (type, name, base hours). Index miFrozenColumnCount - 1, here
    /// 2, is the editable base-hours column and day columns begin at index 3; the day-of-year,
    /// footer and paste arithmetic all derive from this value.
    /// </summary>
    private readonly int miFrozenColumnCount = 3;
    /// <summary>
    /// Set to true whenever absences are created or deleted through SetOrClearSelectedAbsence or
    /// SetCellAbsence, or base hours change; nothing in this form resets it, so the caller can read
    /// it after the dialog closes.
    /// </summary>
    public bool ValuesChanged = false;

    private AMEngine.Engine moAMEngine;
    private frmMain moFrmMain;
    private Form moFrmParent;
    /// <summary>
    /// Candidate cell for the next tooltip; set on mouse move when no tooltip is visible, read by
    /// the display timer, and cleared when a tooltip is hidden.
    /// </summary>
    private GridCell moLastMouseOverCell;
    /// <summary>
    /// Only the most recently created provider; every absence cell keeps its own provider in slot 1
    /// of its Tag array, which is what the show and hide code uses.
    /// </summary>
    private sgCellSuperTooltipProvider moSTP;
    /// <summary>
    /// Space above and below the grid panel (panel top plus footer height), measured while the form
    /// is not yet initialized and subtracted from the client height on every resize.
    /// </summary>
    private int miHeightSubstract;
    /// <summary>
    /// While false, SetupForm also reloads the absence reasons, captions, icons, grid options and
    /// fonts. ShowEditDialog sets it after the first build; the reason editor clears it to force a
    /// reload.
    /// </summary>
    private bool mbFrmIsInitialized = false;
    /// <summary>
    /// Index of the footer row, which SetupForm always appends last; user rows are those below this
    /// index, so set, paste and footer code use it as an exclusive upper bound.
    /// </summary>
    private int miLastGridRowIndex = 0;
    /// <summary>
    /// Sum of all users' daily base hours, computed by GetGridFooterRow; every day footer value is
    /// this sum minus the hours booked that day.
    /// </summary>
    private double mdblWorkdaySum = 0;
    /// <summary>
    /// Column index of the startup day, or 0 when that day is not among the built columns; 0
    /// disables the today button and skips the initial scroll, since no day column can have index
    /// 0.
    /// </summary>
    private int miTodaysColumnIndex = 0;
    private Font moFontSGnormal;
    private Font moFontSGbold;
    private Font moFontSGbold_larger;
    private DateTime mdStartupDate;
    /// <summary>
    /// The same name is used to take, refresh and release the utility lock, so every open instance
    /// of this dialog competes for one lock.
    /// </summary>
    private readonly string msLockName = Handler.LanguageHandler.AllText.Specials.T_NamedLockRessourceplanning;

    private System.Windows.Forms.Timer _moLockTimer;

    /// <summary>
    /// Records what the last copy captured and so which paste algorithm runs; NONE means there is
    /// nothing to paste.
    /// </summary>
    private enum eGridCopyMode
    {
      NONE = 0,
      CELLS = 1,
      ROWS = 2,
      COLUMNS = 3
    }

    /// <summary>
    /// For CELLS and COLUMNS an ArrayList of per-column ArrayLists of GridCell, one inner list per
    /// column with cells top to bottom; for ROWS an ArrayList of GridRow. It stores the grid's cell
    /// and row objects themselves, not copies of their values.
    /// </summary>
    private System.Collections.ArrayList moCopySource;
    /// <summary>
    /// Built from the selection at paste time in the same per-column shape as the copy source, so
    /// both can be compared with IsMultiselect and matched column by column.
    /// </summary>
    private System.Collections.ArrayList moCopyTarget;
    /// <summary>
    /// Extra columns skipped during a paste because the target cell there is not selectable;
    /// PasteSelectedCells adds it to every target column, so once raised it shifts all following
    /// columns of that block to the right.
    /// </summary>
    private int miPasteColumnOffset;
    /// <summary>
    /// Set when the gathered selection has a gap between column indexes, i.e. unselectable weekend
    /// or holiday columns lay inside it; the paste then gathers the target with placeholders too,
    /// so both lists line up column for column.
    /// </summary>
    private bool mbCopySourceContainsLockedColumns;

    /// <summary>
    /// Reset to NONE at the start of every copy and set only when something was stored.
    /// </summary>
    private eGridCopyMode meCopyMode = eGridCopyMode.NONE;

    #endregion Fields
    #region Constructors

    public FrmResourcesGrid()
    {
      this.moLockTimer = null; // Clear timer reference
      this.InitializeComponent();
    }

    /// <summary>
    /// Assigning a timer unhooks the tick handler from the previous timer and hooks it to the new
    /// one, so exactly one timer refreshes the lock; assigning null just detaches. Both accessors
    /// are synchronized on the form instance.
    /// </summary>
    private Timer moLockTimer
    {
      [MethodImpl(MethodImplOptions.Synchronized)]
      get  {
        return this._moLockTimer;
      }

      [MethodImpl(MethodImplOptions.Synchronized)] 
      set  {
        if(this._moLockTimer != null)
        {
          this._moLockTimer.Tick -= moLockTimer_Tick;
        }
        this._moLockTimer = value;
        if(this._moLockTimer != null)
        {
          this._moLockTimer.Tick += moLockTimer_Tick;
        }
      }
    }

    #endregion Constructors

    #region Methods

    /// <summary>
    /// Asks the provider in Tag slot 1 to raise its display event, then records the cell as last
    /// hovered. Its only caller passes moLastMouseOverCell itself, so the Tag that is checked and
    /// the Tag that is cast belong to the same cell; cells without an absence have a null Tag and
    /// get no tooltip.
    /// </summary>
    private void CellTooltipShow(GridCell poCell)
    {
      Logging.TraceEnterMethods(this);

      if (poCell == null)
      {
        return; 
      }

      if (moLastMouseOverCell.Tag != null && ((object[])moLastMouseOverCell.Tag)[1] is sgCellSuperTooltipProvider)
      {
        ((sgCellSuperTooltipProvider)((object[])poCell.Tag)[1]).Show();
      }
      this.moLastMouseOverCell = poCell;

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Hides only when the last hovered cell carries a provider, and clears the reference only in
    /// that case; after hovering a plain cell the reference stays until the mouse reaches another
    /// cell.
    /// </summary>
    private void CellTooltipHide()
    {
      Logging.TraceEnterMethods(this);
      
      if (moLastMouseOverCell != null && moLastMouseOverCell.Tag != null && ((object[])moLastMouseOverCell.Tag)[1] is sgCellSuperTooltipProvider)
      {
        ((sgCellSuperTooltipProvider)((object[])moLastMouseOverCell.Tag)[1]).Hide();
        this.moLastMouseOverCell = null;
      }

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Acts only when the mouse enters a different cell. With no tooltip visible, the cell becomes
    /// the candidate and the display timer starts; while a tooltip is visible, the hide timer
    /// starts instead and the candidate stays unchanged, so the visible tooltip is not replaced
    /// directly.
    /// </summary>
    private void Supergrid_CellMouseMove(object sender, MouseEventArgs e)
    {
      Logging.TraceEnterMethods(this);
      
      var lcElement = this.SuperGrid.GetElementAt(e.X, e.Y);

      try
      {
        if(lcElement is GridCell   &&   lcElement != moLastMouseOverCell)
        { 
          if(SuperTooltip.SuperTooltipControl == null   ||   SuperTooltip.SuperTooltipControl.Visible == false)
          {
            moLastMouseOverCell = (GridCell)lcElement;
            TooltipDisplayDelay.Start();
          }
          else
          {
            TooltipHideDelay.Start();
          }
        }
      }
      catch(Exception ex)
      {
        moLogger.Error("Supergrid_CellMouseMove: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      Logging.TraceLeaveMethods(this);
    }

    private void TooltipDisplayDelay_Tick(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);

      try
      {
        // Stopping first makes the timer one-shot: each start shows at most one tooltip. Selected
        // cells get none, so a tooltip does not cover a cell being worked on.
        TooltipDisplayDelay.Stop();

        if(moLastMouseOverCell != null   &&   moLastMouseOverCell.IsSelected == false)
        {
          CellTooltipShow(moLastMouseOverCell);
        }
      }
      catch(Exception ex)
      {
        moLogger.Error("TooltipDisplayDelay_Tick: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Converts the screen cursor position into the control's client coordinates and tests it
    /// against the client rectangle; used to keep a tooltip open while the mouse is on the tooltip
    /// window itself.
    /// </summary>
    private bool MouseIsOverControl(Control c)
    {
      Point gcR = c.PointToClient(Control.MousePosition);
      bool isMouseOver = c.ClientRectangle.Contains(gcR);
      return isMouseOver;
    }

    private void TooltipHideDelay_Tick(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);

      try
      {
        // Both timers stop so a pending show cannot fire after the hide decision; if the mouse has
        // moved onto the tooltip window, it stays open until a later hide attempt.
        TooltipHideDelay.Stop();
        TooltipDisplayDelay.Stop();

        if(SuperTooltip.SuperTooltipControl == null   ||   MouseIsOverControl(SuperTooltip.SuperTooltipControl) == false)
        {
          CellTooltipHide();
        }
      }
      catch(Exception ex)
      {
        moLogger.Error("TooltipHideDelay_Tick: '{0}'", ex);
        moFrmMain.HandleException(this, ex);
      }

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Appends one 35-pixel column per day of the month and a group header spanning them. Each
    /// column's DataPropertyName is the date in short date format, whose last four characters later
    /// code reads as the year; weekend and holiday columns get Tag "notselectable" and a bold
    /// header, which user rows, footer and IsMultiselect rely on.
    /// </summary>
    private void AddCalendarHeadergroup(GridPanel poPanel, int piYear, int piMonth, string psShortState)
    {
      Logging.TraceEnterMethods(this);
      
      ColumnGroupHeader lcGH = new ColumnGroupHeader();
      // The fixed year only yields the localized month name; the real year is appended, so every
      // group header ends in the four-digit year that GetTooltipHeaderText reads back.
      lcGH.HeaderText = string.Format("{0} {1}", new DateTime(2020, piMonth, 1).ToString("MMMM"), piYear);
      lcGH.RowHeight = 30;

      int liDaysInMonth = DateTime.DaysInMonth(piYear, piMonth);

      for (int lii = 1; lii <= liDaysInMonth; lii++)
      {
        DateTime llDate = new DateTime(piYear, piMonth, lii);

        // The header has two lines, weekday abbreviation and two-digit day, for example "Mo" and
        // "05"; GetColumnName takes the first line to match weekdays when pasting, and the tooltip
        // header joins both lines.
        GridColumn lcGC = new GridColumn(llDate.ToString("ddd") + Environment.NewLine + lii.ToString().PadLeft(2, '0')) 
        {
          ResizeMode = ColumnResizeMode.MoveFollowingElements,
          Width = 35,
          AllowSelection = true,
          AllowEdit = false,
          DataPropertyName = llDate.ToString("d")
        };

        Boolean lbBold = false;

        if (llDate.DayOfWeek == DayOfWeek.Saturday   ||   llDate.DayOfWeek == DayOfWeek.Sunday)
        {
          lbBold = true;
          lcGC.Tag = "notselectable";
        }

        // The index is read before the column is added, so it equals the new column's index; only
        // a day matching miYear, the startup month and the startup day sets it.
        if (piYear == miYear   &&   miMonth == piMonth   &&   miDay == lii)
        {
          miTodaysColumnIndex = poPanel.Columns.Count;

          lcGC.ToolTip = Handler.LanguageHandler.AllText.Labels.T_Today + Environment.NewLine;
          lcGC.HeaderStyles.Default.TextColor = Color.FromArgb(64, 255, 0, 0);
        }

        // The two-character state code becomes an eBL value for the holiday helper; a non-empty
        // name marks the day as a holiday, is appended to the column tooltip and makes the column
        // locked like a weekend.
        string lsReason = AMEngine.Helper.Planning.GetGermanHolidayName(llDate, (AMEngine.Helper.Planning.eBL)Convert.ToInt32(Enum.Parse(typeof(AMEngine.Helper.Planning.eBL), psShortState)));

        if(string.IsNullOrEmpty(lsReason) == false)
        {
          lcGC.ToolTip += lsReason;
          lbBold = true;
          lcGC.Tag = "notselectable";
        }

        if (lbBold == true)
        {
          lcGC.HeaderStyles.Default.Font = moFontSGbold;
        }
        else
        {
          lcGC.HeaderStyles.Default.Font = moFontSGnormal;
        }

        poPanel.Columns.Add(lcGC);

        if (lii == 1)
        {
          // The group spans the display indexes of its first and last day column;
          // GetTooltipHeaderText finds a column's month by testing which range contains its
          // display index.
          lcGH.StartDisplayIndex = poPanel.Columns.GetDisplayIndex(lcGC);
        }
        if (lii == liDaysInMonth)
        {
          lcGH.EndDisplayIndex = poPanel.Columns.GetDisplayIndex(lcGC);
        }
      }

      poPanel.ColumnHeader.GroupHeaders.Add(lcGH);

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Rebuilds the grid from scratch for miYear: header columns, one row per active user read from
    /// the engine, and a fresh footer. It runs on first show, on a year change, after clearing all
    /// and after editing reasons; the one-time block also creates the fonts that
    /// AddCalendarHeadergroup and the footer need, so it must run before any column is built.
    /// </summary>
    private void SetupForm()
    {
      Logging.TraceEnterMethods(this);

      System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

      this.Icon = moAMEngine.AppHandler.IconHandler.GetIcon("application", IconHandler.ImageSizes.Size16x16);
      this.Text = string.Format("{0} - {1}", moAMEngine.AppHandler.BrandingSettings.ApplicationName, Handler.LanguageHandler.AllText.Labels.T_Resources);
      this.lblItem.Text = Handler.LanguageHandler.AllText.Labels.T_Resources;
      this.lblItem.Image = moAMEngine.AppHandler.IconHandler.GetImage("ressources", IconHandler.ImageSizes.Size24x24);

      // Without a planning licence the header panel grows from 36 to 72 pixels and the grid panel
      // moves down by the same 36; this happens before miHeightSubstract is measured, so resizing
      // keeps the extra space.
      if (moFrmMain.PlanningIsLicensed == false)
      {
        lblItemLicense.Visible = true;
        lblItemLicense.Text = "Sie verwenden die Schulungslizenz der Ressourcenplanung";
        lblItemLicense.Image = moAMEngine.AppHandler.IconHandler.GetImage("info2", IconHandler.ImageSizes.Size32x32);
        pnlLblItems.Height = 72;
        pnlOuterSupergrid.Top = 106;
      }

      // Offers next, current and previous year and selects the middle entry, which equals miYear,
      // so the change handler finds no difference and does not rebuild. After a year change the
      // list is refilled around the new year, so the offered years move with each selection.
      cboStartingYear.Items.Clear();
      cboStartingYear.Items.Add(this.miYear + 1);
      cboStartingYear.Items.Add(this.miYear);
      cboStartingYear.Items.Add(this.miYear - 1);
      cboStartingYear.SelectedItem = cboStartingYear.Items[1];

      if (this.mbFrmIsInitialized == false)
      {
        miHeightSubstract = this.pnlOuterSupergrid.Top + this.pnlFooter.Height;
        
        // A previously selected reason index survives the reload when still in range, otherwise
        // the last reason is chosen; for example with five reasons and a previous index of 6,
        // index 4 is selected. An empty list leaves nothing selected.
        int liSelectedIndex = 0;
        if (cboAbsenceReasons.SelectedItem != null)
        {
          liSelectedIndex = cboAbsenceReasons.SelectedIndex;
        }

        List<AbsenceReasonsRecord> lcReasonList = moAMEngine.DAOReadAllAbsenceReasons();
        cboAbsenceReasons.Items.Clear();

        foreach (AbsenceReasonsRecord lcRec in lcReasonList)
        {
          ComboItem lcItem = new ComboItem();
          // Each item carries the reason's color as background and the reason's ID in Tag;
          // SetOrClearSelectedAbsence later casts that Tag to Guid and copies the back color into
          // the new absence record.
          lcItem.BackColor = Color.FromArgb(lcRec.Color);
          lcItem.FontName = cboAbsenceReasons.Font.Name;
          lcItem.Text = lcRec.Reason;
          lcItem.ForeColor = AMEngine.Helper.ColorFunctions.ContrastColor(this.BackColor);
          lcItem.Tag = lcRec.ID;
          
          cboAbsenceReasons.Items.Add(lcItem);
        }

        if (liSelectedIndex <= cboAbsenceReasons.Items.Count - 1) 
        {
          cboAbsenceReasons.SelectedItem = cboAbsenceReasons.Items[liSelectedIndex];
        }
        else if (cboAbsenceReasons.Items.Count > 0)
        {
          cboAbsenceReasons.SelectedItem = cboAbsenceReasons.Items[cboAbsenceReasons.Items.Count - 1];
        }

        // Default duration is index 15, the sixteenth designer entry, which reads 8,0; a choice
        // made earlier in the dialog is kept instead.
        liSelectedIndex = 15;
        if (cboDuration.SelectedItem != null)
        {
          liSelectedIndex = cboDuration.SelectedIndex;
        }
        cboDuration.SelectedItem = cboDuration.Items[liSelectedIndex];


        btnToday.Image = moAMEngine.AppHandler.IconHandler.GetImage("today", IconHandler.ImageSizes.Size24x24);
        btnToday.Tooltip = Handler.LanguageHandler.AllText.Labels.T_Today;
        btnEditAbsenceReasons.Image = moAMEngine.AppHandler.IconHandler.GetImage("edit", IconHandler.ImageSizes.Size16x16);
        btnEditAbsenceReasons.Tooltip = Handler.LanguageHandler.AllText.ToolTips.T_EditAbsenceReasons;
        btnSetAbsence.Image = moAMEngine.AppHandler.IconHandler.GetImage("set_ressource", IconHandler.ImageSizes.Size16x16);
        btnSetAbsence.Tooltip = Handler.LanguageHandler.AllText.ToolTips.T_SetAbsence;
        btnDeleteAbsence.Image = moAMEngine.AppHandler.IconHandler.GetImage("delete", IconHandler.ImageSizes.Size16x16);
        btnDeleteAbsence.Tooltip = Handler.LanguageHandler.AllText.ToolTips.T_DeleteAbsence;

        lblHours.Text = Handler.LanguageHandler.AllText.Labels.T_Hours + ":";
        lblStartingYear.Text = Handler.LanguageHandler.AllText.Labels.T_StartingYear + ":";
        lblAbsenceReason.Text = Handler.LanguageHandler.AllText.Labels.T_AbsenceReason + ":";

        btnClose.Text = Handler.LanguageHandler.AllText.Labels.T_Close;

        miCopySelectedCells.Image = moAMEngine.AppHandler.IconHandler.GetImage("clipboard_copy", IconHandler.ImageSizes.Size16x16);
        miCopySelectedCells.Text = Handler.LanguageHandler.AllText.Labels.T_Copy;
        miPasteSelectedCells.Image = moAMEngine.AppHandler.IconHandler.GetImage("clipboard_paste", IconHandler.ImageSizes.Size16x16);
        miPasteSelectedCells.Text = Handler.LanguageHandler.AllText.Labels.T_Paste;
        miDeleteAbsence.Image = moAMEngine.AppHandler.IconHandler.GetImage("delete", IconHandler.ImageSizes.Size16x16);
        miDeleteAbsence.Text = Handler.LanguageHandler.AllText.Labels.T_Delete;
        miSetAbsence.Image = moAMEngine.AppHandler.IconHandler.GetImage("set_ressource", IconHandler.ImageSizes.Size16x16);
        miSetAbsence.Text = Handler.LanguageHandler.AllText.Labels.T_Set;


        //--- Supergrid

        SuperGrid.Location = new Point(0,0);
        // Grid options that stay fixed for the dialog's lifetime: the three leading columns freeze
        // and clicks on column or group headers select whole columns, which is what makes COLUMNS
        // copies possible.
        SuperGrid.EnableFastScrolling = true;
        SuperGrid.PrimaryGrid.FrozenColumnCount = miFrozenColumnCount;
        SuperGrid.PrimaryGrid.TopLeftHeaderSelectBehavior = TopLeftHeaderSelectBehavior.NoSelection;
        SuperGrid.PrimaryGrid.ColumnHeaderClickBehavior = ColumnHeaderClickBehavior.Select;
        SuperGrid.PrimaryGrid.ImmediateResize = false;
        SuperGrid.PrimaryGrid.ShowRowDirtyMarker = false;
        SuperGrid.PrimaryGrid.ColumnGroupHeaderClickBehavior = ColumnHeaderClickBehavior.Select;
        
        // Created once and shared by all header and footer cells of every rebuild: normal for
        // plain day headers, bold for weekends and holidays, one point larger and bold for the
        // footer sums.
        moFontSGnormal = new Font(SuperGrid.Font.Name, SuperGrid.Font.Size, FontStyle.Regular);
        moFontSGbold = new Font(SuperGrid.Font.Name, SuperGrid.Font.Size, FontStyle.Bold);
        moFontSGbold_larger = new Font(SuperGrid.Font.Name, SuperGrid.Font.Size + 1, FontStyle.Bold);
      }

      GridPanel lcPanel = SuperGrid.PrimaryGrid;

      // Window painting is suspended only around clearing the grid, to avoid flicker while
      // thousands of cells are removed. Before the dialog is shown the grid has no window yet and
      // nothing to keep from redrawing; reading Handle then would make the window outside its
      // parent under Mono, where it never shows.
      LockWindowUpdate(this.SuperGrid.IsHandleCreated ? this.SuperGrid.Handle : IntPtr.Zero);
      lcPanel.Rows.Clear();
      lcPanel.Columns.Clear();
      lcPanel.ColumnHeader.GroupHeaders.Clear();
      LockWindowUpdate(IntPtr.Zero);

      // Column 0 only shows the row's info image (user or sum); like the name column it cannot be
      // selected, so selections start at the base-hours column at the earliest.
      lcPanel.Columns.Add(new GridColumn("Typ") 
      {
        ResizeMode = ColumnResizeMode.None,
        AllowSelection = false,
        AllowEdit = false,
        Width = 34
      });

      lcPanel.Columns.Add(new GridColumn("Name")
      {
        ResizeMode = ColumnResizeMode.None,
        AllowSelection = false,
        AllowEdit = false,
        AutoSizeMode = ColumnAutoSizeMode.DisplayedCells
      });

      // Column 2 holds each user's daily base hours and is the only editable column; its double
      // editor accepts 0 to 12. EndEdit stores the value, CellValueChanged handles decreases, and
      // SelectionChanged drops it from selections so set and paste never touch it.
      GridColumn lcGCdailyTime = new GridColumn("Basis" + Environment.NewLine + "Anwesen-" + Environment.NewLine + "heit")
      {
        ResizeMode = ColumnResizeMode.None,
        AllowSelection = true,
        AllowEdit = true,
        EditorType = typeof(GridDoubleInputEditControl),
        AutoSizeMode = ColumnAutoSizeMode.DisplayedCellsExceptHeader
      };

      ((GridDoubleInputEditControl)lcGCdailyTime.EditControl).MinValue = 0;
      ((GridDoubleInputEditControl)lcGCdailyTime.EditControl).MaxValue = 12;
      lcPanel.Columns.Add(lcGCdailyTime);

      // Reset before the columns are built, so a year without the startup day leaves it at 0 and
      // disables the today button.
      miTodaysColumnIndex = 0;

      // Builds twelve month groups for miYear (lii 0) and one for January of miYear + 1 (lii 1).
      // In a non-leap year this gives day columns 3 to 367 for the year and 368 to 398 for the
      // next January, 399 columns in all; a leap year shifts the January block by one.
      for(int lii = 0; lii <= 1; lii++) 
      {
        for (int liMonthCounter = 1, loopTo = ((lii == 0) ? 12 : 1); liMonthCounter <= loopTo; liMonthCounter++)
        {
          // Takes the two characters after the first '(' of msState; if there is no '(', IndexOf
          // gives -1 and the first two characters are used. ShowEditDialog returns before this
          // point when the state is empty.
          AddCalendarHeadergroup(lcPanel, this.miYear + lii, liMonthCounter, this.msState.Substring(this.msState.IndexOf("(") + 1).Substring(0, 2));
        }
      }


      btnToday.Enabled =  this.miTodaysColumnIndex > 0;

      //--- Rows ---

      List<GridRow> lcList = new List<GridRow>();

      // One engine query for the absences of each user follows in GetGridUserRow, so building time
      // grows with the number of active users.
      foreach (UsersRecord lcUR in moAMEngine.DAOReadActiveUsers())
      {
        lcList.Add(this.GetGridUserRow(lcUR));
      }

      lcPanel.Rows.AddRange(lcList);

      // Passing true makes the footer sum over every existing row, because no footer is in the
      // grid yet; the footer index is then fixed as the last row.
      lcPanel.Rows.Add(this.GetGridFooterRow(true));
      miLastGridRowIndex = lcPanel.Rows.Count - 1;

      // Sizes the grid panels to the current client area, which RestoreFormSettings may have
      // changed before the first build.
      this.pnlOuterSupergrid.Width = this.ClientSize.Width;
      this.pnlOuterSupergrid.Height = this.ClientSize.Height - miHeightSubstract;
      this.SuperGrid.Size = this.pnlSupergrid.Size;

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Builds one row for a user: one cell per current column, the base hours in column 2 and, in
    /// day columns, the stored absence found by year and day of year. The row's Tag is the
    /// UsersRecord, which footer and paste code use to tell user rows from the footer, whose Tag
    /// stays null.
    /// </summary>
    private GridRow GetGridUserRow(UsersRecord poUR)
    {
      Logging.TraceEnterMethods(this);
      
      GridRow lcRow = new GridRow 
      {
        Tag = poUR,
        RowHeight = 22
      };

      // Absences returned for the user and miYear are indexed by year, then by day of year; two
      // records for the same day of one year make Add throw.
      Dictionary<int,Dictionary<int, UserAbsencesRecord>> laAbsences = new Dictionary<int, Dictionary<int, UserAbsencesRecord>>();
      
      foreach (UserAbsencesRecord lcUAR in moAMEngine.DAOReadUserAbsences(poUR.ID, this.miYear))
      {
        if (laAbsences.ContainsKey(lcUAR.Year) == false)
        {
          laAbsences.Add(lcUAR.Year, new Dictionary<int, UserAbsencesRecord>());
        }

        laAbsences[lcUAR.Year].Add(lcUAR.DayOfYear, lcUAR);
      }

      for (int lii = 0; lii <= SuperGrid.PrimaryGrid.Columns.Count-1; lii++) 
      {
        UserAbsencesRecord lcUAR = null;

        GridCell lcCell = new GridCell();

        lcRow.Cells.Add(lcCell);

        // Read after the cell is added, so it is the cell's column index, which the tooltip header
        // overload for indexes takes.
        int liDisplay = lcCell.ColumnIndex;
        
        if (lii == miFrozenColumnCount - 1) 
        {
          lcCell.CellStyles.Default.BorderColor.Right = Color.Black;
          lcCell.CellStyles.Default.BorderThickness.Right = 2;
          lcCell.CellStyles.Default.Alignment = AMEngine.Helper.Grid.R;
          lcCell.CellStyles.Default.Padding.Right = 3;

          lcCell.Value = poUR.DailyWorkingHours;

          // A user with zero base hours shows the value in red; EndEdit applies the same rule
          // after editing.
          if(Convert.ToDouble(lcCell.Value) == 0)
          {
            lcCell.CellStyles.Default.TextColor = Color.Red;
          }
        }
        else if (lii >= miFrozenColumnCount) 
        {
          // Weekend and holiday cells cannot be selected and get a faint gray background; a stored
          // absence on such a day is still shown below.
          if (SuperGrid.PrimaryGrid.Columns[lii].Tag != null   &&   SuperGrid.PrimaryGrid.Columns[lii].Tag.ToString() == "notselectable")
          {
            lcCell.AllowSelection = false;
            lcCell.CellStyles.Default.Background.Color1 = Color.FromArgb(32, 211, 211, 211);
          }
          
          lcCell.CellStyles.Default.Alignment = AMEngine.Helper.Grid.C;

          // The column's year is the last four characters of its short date; GetDayOfYear then
          // maps the column to its day, for example column 3 to day 1 of miYear.
          int liCurrentYear = Convert.ToInt32(SuperGrid.PrimaryGrid.Columns[lii].DataPropertyName.Substring(SuperGrid.PrimaryGrid.Columns[lii].DataPropertyName.Length - 4));
          
          if (laAbsences.ContainsKey(liCurrentYear) == true)
          {
            laAbsences[liCurrentYear].TryGetValue(GetDayOfYear(lii), out lcUAR);
          }

          if (lcUAR != null) 
          {
            lcCell.Value = string.Format("{0:f}", lcUAR.Hours);
            lcCell.CellStyles.Default.Background.Color1 = Color.FromArgb(lcUAR.Color);
            lcCell.CellStyles.Default.TextColor = AMEngine.Helper.ColorFunctions.ContrastColor(lcCell.CellStyles.Default.Background.Color1);
            // The Tag ends as the pair of record and provider: slot 0 is read back by set, delete
            // and paste code, slot 1 by the tooltip show and hide code.
            lcCell.Tag = new object[] { lcUAR };
            moSTP = new sgCellSuperTooltipProvider(lcCell);
            lcCell.Tag = new object[] {lcUAR, moSTP };
            SuperTooltip.SetSuperTooltip(moSTP, new SuperTooltipInfo
            {
              HeaderText = GetTooltipHeaderText(liDisplay) + ": ", 
              BodyImage = moAMEngine.AppHandler.IconHandler.GetImage("user", IconHandler.ImageSizes.Size24x24), 
              BodyText = poUR.Name + " - " + lcUAR.Reason
            });
          }
        }
      }
      
      // The footer row sets the same two cells to a sum image and a label, which is how the two
      // kinds of rows look different.
      lcRow.Cells[0].InfoImage = moAMEngine.AppHandler.IconHandler.GetImage("user", IconHandler.ImageSizes.Size16x16);
      lcRow.Cells[0].InfoText = Handler.LanguageHandler.AllText.Labels.T_Users;
      lcRow.Cells[1].Value = poUR.Name;

      Logging.TraceLeaveMethods(this);

      return lcRow;
    }


    /// <summary>
    /// Returns the state stored in the database info. When none is stored, the state dialog asks
    /// the user and the choice is saved; cancelling returns an empty string, which makes
    /// ShowEditDialog release its lock and return without showing the grid.
    /// </summary>
    private string SelectState()
    {
      Logging.TraceEnterMethods(this);
      string lcState = "";
      DatabaseInfoRecord lcDBIR = moAMEngine.DAOReadDatabaseInfo();
      if(string.IsNullOrWhiteSpace(lcDBIR.State) == true) 
      {
        var lcST = new frmSelectState { DBInfoRecord = lcDBIR };
        if (lcST.ShowDialog(moFrmParent, moFrmMain, moAMEngine) == DialogResult.OK) 
        {
          moAMEngine.DAOUpdateDatabaseinfo(lcST.DBInfoRecord);
          lcState = lcST.DBInfoRecord.State;
        }
      }
      else
      {
        lcState = lcDBIR.State;
      }

      Logging.TraceLeaveMethods(this);
      return lcState;
    }

    /// <summary>
    /// Entry point. The lock is taken before anything is shown, and without a configured or chosen
    /// state the method releases the lock before returning, because FormClosing never runs then.
    /// </summary>
    public void ShowEditDialog(AMEngine.Engine poAMEngine, Form poFrmParent, frmMain poFrmMain, DateTime pdStartupDate)
    {
      Logging.TraceEnterMethods(this);

      this.moAMEngine = poAMEngine;
      this.moFrmParent = poFrmParent;
      this.moFrmMain = poFrmMain;
      mdStartupDate = pdStartupDate;

      try
      {
        // The startup date decides the displayed year and the today marker; the field initializers
        // are only defaults for the constructor.
        miYear = mdStartupDate.Year;
        miMonth = mdStartupDate.Month;
        miDay = mdStartupDate.Day;

        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

        // The lock is held while the state dialog may be open, so a second instance cannot start
        // planning at the same time.
        this.SetNamedLock();
          
        this.moFrmMain.State = SelectState();
        this.msState = this.moFrmMain.State;

        if (string.IsNullOrWhiteSpace(this.msState)) 
        {
          if (this.moLockTimer != null)
          {
            this.moLockTimer.Stop();
            this.moLockTimer.Dispose();
          }
          this.moLockTimer = null; // Clear timer reference
          this.moAMEngine.UnLock(AMEngine.Engine.LockTarget.Utility, Guid.Empty, this.msLockName, false);
          return;
        }

        // The vacation code is derived from the same two state characters, but only while it is
        // still unset, so an existing code on the main form is kept.
        if (this.moFrmMain.eVacationCode == AMEngine.Helper.Planning.eBL.NONE)
        {
          this.moFrmMain.eVacationCode = (AMEngine.Helper.Planning.eBL)(int)Enum.Parse(typeof(AMEngine.Helper.Planning.eBL), this.msState.Substring(this.msState.IndexOf("(") + 1).Substring(0, 2));
        }

        // Opens the progress window that frmResourcesGrid_Shown closes through StopProgressBar
        // after the grid is visible.
        StartProgressBar();
      
        // Restoring size and position before SetupForm lets the first build size the grid panels
        // to the restored client area.
        this.moAMEngine.AppHandler.DynamicSettings.RestoreFormSettings(this, null);
        SetupForm();

        mbFrmIsInitialized = true;
        // Blocks until the dialog closes; FormClosing then releases the lock. On an exception the
        // progress window is closed and the exception rethrown to the caller.
        this.ShowDialog(poFrmParent);
      }
      catch(Exception)
      {
        Handler.CloseProgress();
        Cursor.Current = Cursors.Default;
        throw;
      }

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Opens a two-step progress window and advances it to the first step; the half-second sleep
    /// blocks the UI thread. StopProgressBar does the second step and closes the window, so the two
    /// are always used as a pair.
    /// </summary>
    private void StartProgressBar()
    {
      Logging.TraceEnterMethods(this);

      var piS = Handler.LanguageHandler.AllText.Messages.Informations;

      Handler.ShowProgress(piS.T_PrepareUC, "", true, 2, this);
      Handler.NextProgressStep(piS.T_PreparingData + "...");
      System.Threading.Thread.Sleep(500);

      Logging.TraceLeaveMethods(this);
    }

    private void StopProgressBar()
    {
      Logging.TraceEnterMethods(this);

      Handler.NextProgressStep(Handler.LanguageHandler.AllText.Messages.Informations.T_PreparingData + "...");
      System.Threading.Thread.Sleep(500);
      Handler.CloseProgress();

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Turns a day-column index into a 1-based day of year. Day columns start at
    /// miFrozenColumnCount, so subtracting miFrozenColumnCount - 1 makes index 3 day 1 and index 40
    /// day 38; for columns of the following January the length of miYear is also subtracted, so in
    /// a non-leap year index 368 gives 368 - 2 - 365 = 1.
    /// </summary>
    private int GetDayOfYear(int poColumnIndex)
    {
      Logging.TraceEnterMethods(this);

      int liDaysInYear = DateTime.IsLeapYear(miYear) ? 366 : 365;

      string lsName = this.SuperGrid.PrimaryGrid.Columns[poColumnIndex].DataPropertyName;
      int liResult;

      if (Convert.ToInt32(lsName.Substring(lsName.Length - 4)) == miYear)
      {
        liResult = poColumnIndex - (miFrozenColumnCount - 1);
      }
      else
      {
        liResult = poColumnIndex - (miFrozenColumnCount - 1) - liDaysInYear;
      }

      Logging.TraceLeaveMethods(this);
      return liResult;
    }

    /// <summary>
    /// With pbSet true, every selected day cell of a user row gets the current reason and hours;
    /// with false, every selected cell holding an absence is cleared. Replaced and cleared records
    /// are deleted and new ones created in one batch each, then the footer row is rebuilt. A
    /// piValue of 1 to 9 replaces the combo duration.
    /// </summary>
    private void SetOrClearSelectedAbsence(bool pbSet, int piValue = 0)
    {
      Logging.TraceEnterMethods(this);

      Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

      List<GridCell> lcSelectedCells = this.SuperGrid.PrimaryGrid.GetSelectedElements().GetCells();
      
      if(lcSelectedCells.Count > 0)
      {
        List<UserAbsencesRecord> lcUARsNew = new List<UserAbsencesRecord>();
        List<UserAbsencesRecord> lcUARsOld = new List<UserAbsencesRecord>();

        foreach (GridCell lcGC in lcSelectedCells)
        {
          
          // Only user rows and day columns can be set. A selected cell outside that range falls to
          // the clearing branch, which does nothing because footer and frozen cells never get a
          // Tag.
          if (lcGC.RowIndex < miLastGridRowIndex && lcGC.ColumnIndex >= miFrozenColumnCount && pbSet == true)
          {
            if(lcGC.Tag != null)
            {
              lcUARsOld.Add((UserAbsencesRecord)((object[])lcGC.Tag)[0]);
            }
            
            double ldDailyWorkingHours = ((UsersRecord)this.SuperGrid.PrimaryGrid.Rows[lcGC.RowIndex].Tag).DailyWorkingHours;
            
            // Hours are capped at the user's base hours: base 6 with key 8 gives 6, and a combo
            // value of 4,0 gives 4. The combo text is parsed with the current culture, so its
            // comma entries read as fractions where comma is the decimal separator.
            if(piValue > 0)
            {
              lcGC.Value = (ldDailyWorkingHours < piValue ? ldDailyWorkingHours : piValue);
            }
            else
            {
              lcGC.Value = (ldDailyWorkingHours < Convert.ToDouble(cboDuration.Text) ? ldDailyWorkingHours : Convert.ToDouble(cboDuration.Text));
            }

            // With zero base hours nothing is created and the cell is emptied, but a record
            // already on the cell is still in the old list and is deleted below.
            if(Convert.ToDouble(lcGC.Value) > 0)
            {
              lcGC.Value = string.Format("{0:f}", lcGC.Value);

              ComboItem lcCI = (ComboItem)cboAbsenceReasons.SelectedItem;

              lcGC.CellStyles.Default.Background.Color1 = lcCI.BackColor;
              lcGC.CellStyles.Default.TextColor = AMEngine.Helper.ColorFunctions.ContrastColor(lcGC.CellStyles.Default.Background.Color1);

              UserAbsencesRecord lcUAR = new UserAbsencesRecord();
              lcUAR.ID = System.Guid.NewGuid();
              lcUAR.UserID = ((UsersRecord)lcGC.GridRow.Tag).ID;
              lcUAR.ReasonID = (System.Guid)lcCI.Tag;
              // Year and date come from the column's DataPropertyName and the day from
              // GetDayOfYear, so a cell in the following January is stored under year miYear + 1.
              lcUAR.Year = Convert.ToInt32(lcGC.GridColumn.DataPropertyName.Substring(lcGC.GridColumn.DataPropertyName.Length - 4, 4));
              lcUAR.DayOfYear = GetDayOfYear(lcGC.ColumnIndex);
              lcUAR.AbsenceDate = DateTime.Parse(lcGC.GridColumn.DataPropertyName);
              lcUAR.Hours = Convert.ToDouble(lcGC.Value);
              lcUAR.Color = lcCI.BackColor.ToArgb();
              lcUAR.Reason = lcCI.Text;
              lcUAR.CreatedBy = moAMEngine.CurrentWinUser;

              lcUARsNew.Add(lcUAR);

              // The provider is created after the Tag array exists and then placed in slot 1,
              // keeping the same record-and-provider layout that GetGridUserRow builds.
              lcGC.Tag = new object[] {lcUAR, null};
              moSTP = new sgCellSuperTooltipProvider(lcGC);
              ((object[])lcGC.Tag)[1] = moSTP;
              SuperTooltip.SetSuperTooltip(moSTP, new SuperTooltipInfo
              {
                HeaderText = GetTooltipHeaderText(lcGC) + ": ", 
                BodyImage = moAMEngine.AppHandler.IconHandler.GetImage("user", IconHandler.ImageSizes.Size24x24), 
                BodyText = lcGC.GridRow.Cells[1].Value.ToString() + " - " + lcUAR.Reason
              });
            }
            else 
            {
              lcGC.Value = null;
            }
          }
          else if(lcGC.Tag != null)
          {
            lcUARsOld.Add((UserAbsencesRecord)((object[])lcGC.Tag)[0]);
            lcGC.Tag = null;
            lcGC.CellStyles.Default.Background.Color1 = Color.Empty;
            lcGC.Value = null;
          }
        }

        // Deleting the old records before creating the new ones keeps one record per cell even
        // when an existing absence is overwritten.
        if (pbSet == true)
        {
          if(lcUARsOld.Count > 0) 
          {
            moAMEngine.DAODeleteUserAbsencesByRecords(lcUARsOld);
            ValuesChanged = true;
          }
          if(lcUARsNew.Count > 0) 
          {
            moAMEngine.DAOCreateUserAbsences(lcUARsNew);
            ValuesChanged = true;
          }
        }
        else
        {
          if(lcUARsOld.Count > 0) 
          {
            moAMEngine.DAODeleteUserAbsencesByRecords(lcUARsOld);
            ValuesChanged = true;
          }
        }
        
        // Passing false makes the footer builder skip the existing last row, so the replaced
        // footer is not summed into itself.
        this.SuperGrid.PrimaryGrid.Rows[miLastGridRowIndex] = GetGridFooterRow(false);
      }

      System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Builds the tooltip header from the column's two-line name and its month group. Groups 0 to
    /// 11 are the months of miYear, so group index + 1 is the month, and group 12 is the following
    /// January; the year is the group header's last four characters. A column "Mo" / "05" in the
    /// third group of year Y gives "Mo., 05.03.Y".
    /// </summary>
    private string GetTooltipHeaderText(GridCell poCell)
    {
      Logging.TraceEnterMethods(this);
      
      string lsMonth = "";

      int liGHindex = this.SuperGrid.PrimaryGrid.Columns.GetDisplayIndex(poCell.GridColumn);
      for (int lii = 0; lii <= this.SuperGrid.PrimaryGrid.ColumnHeader.GroupHeaders.Count-1; lii++) 
      {
        ColumnGroupHeader lcGH = this.SuperGrid.PrimaryGrid.ColumnHeader.GroupHeaders[lii];
        if (lcGH.StartDisplayIndex <= liGHindex && lcGH.EndDisplayIndex >= liGHindex) 
        {
          if (lii < 12)
          {
            lsMonth = (lii + 1).ToString().PadLeft(2, '0') + ".";
          }
          else
          {
            lsMonth = "01.";
          }
          lsMonth = lsMonth + lcGH.HeaderText.Substring(lcGH.HeaderText.Length - 4);
        }
      }

      Logging.TraceLeaveMethods(this);
      return poCell.GridColumn.Name.Replace(Environment.NewLine, "., ") + "." + lsMonth;
    }

    /// <summary>
    /// Same result as the cell overload, starting from a column index; GetGridUserRow uses it with
    /// the index it read from the newly added cell.
    /// </summary>
    private string GetTooltipHeaderText(int piColumnIndex)
    {
      Logging.TraceEnterMethods(this);
      
      GridColumn lcGC = this.SuperGrid.PrimaryGrid.Columns[piColumnIndex];

      string lsMonth = "";

      int liGHindex = this.SuperGrid.PrimaryGrid.Columns.GetDisplayIndex(lcGC);

      for (int lii = 0; lii <= this.SuperGrid.PrimaryGrid.ColumnHeader.GroupHeaders.Count-1; lii++) 
      {
        ColumnGroupHeader lcGH = this.SuperGrid.PrimaryGrid.ColumnHeader.GroupHeaders[lii];

        if (lcGH.StartDisplayIndex <= liGHindex && lcGH.EndDisplayIndex >= liGHindex) 
        {
          if (lii < 12)
          {
            lsMonth = (lii + 1).ToString().PadLeft(2, '0') + ".";
          }
          else
          {
            lsMonth = "01.";
          }
          lsMonth += lcGH.HeaderText.Substring(lcGH.HeaderText.Length - 4, 4);
        }
      }

      Logging.TraceLeaveMethods(this);
      return lcGC.Name.Replace(Environment.NewLine, "., ") + "." + lsMonth;
    }

    /// <summary>
    /// The button, the Space key and the Set menu item all lead to the same call with the combo
    /// duration; errors are logged and reported without closing the dialog.
    /// </summary>
    private void btnSetAbsence_Click(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);
      try
      {
        SetOrClearSelectedAbsence(true);
      }
      catch (Exception ex)
      {
        moLogger.Error("btnSetAbsence_Click: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Button, Delete key and menu item clear the selection the same way; a cell without an absence
    /// is left as it is.
    /// </summary>
    private void btnDeleteAbsence_Click(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);

      try
      {
        SetOrClearSelectedAbsence(false);
      }
      catch (Exception ex)
      {
        moLogger.Error("btnDeleteAbsence_Click: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// After a drag resize the outer panel takes the full client width and the client height minus
    /// miHeightSubstract, and the grid takes the inner panel's size; suspending layout keeps the
    /// grid from relaying out twice.
    /// </summary>
    private void frmResourcesGrid_ResizeEnd(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);

      try
      {
        this.SuperGrid.SuspendLayout();
        this.pnlOuterSupergrid.Width = this.ClientSize.Width;
        this.pnlOuterSupergrid.Height = this.ClientSize.Height - miHeightSubstract;
        this.SuperGrid.Size = this.pnlSupergrid.Size;
        this.SuperGrid.ResumeLayout();
      }
      catch (Exception ex)
      {
        moLogger.Error("frmResourcesGrid_ResizeEnd: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Repeats the resize steps only while maximized; other size changes wait for ResizeEnd.
    /// </summary>
    private void frmResourcesGrid_Resize(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);

      try
      {
        if (this.WindowState == FormWindowState.Maximized)
        {
          this.SuperGrid.SuspendLayout();
          this.pnlOuterSupergrid.Width = this.ClientSize.Width;
          this.pnlOuterSupergrid.Height = this.ClientSize.Height - miHeightSubstract;
          this.SuperGrid.Size = this.pnlSupergrid.Size;
          this.SuperGrid.ResumeLayout();
        }
      }
      catch (Exception ex)
      {
        moLogger.Error("frmResourcesGrid_Resize: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Runs once the dialog is on screen: the designer keeps the grid hidden, so it is made visible
    /// here, messages are pumped so it gets laid out, and today's column is scrolled into view
    /// before the progress window opened in ShowEditDialog is closed.
    /// </summary>
    private void frmResourcesGrid_Shown(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);

      try
      {
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

        if (miTodaysColumnIndex > 0)
        {
          this.SuperGrid.Visible = true;
          System.Windows.Forms.Application.DoEvents();
          
          this.SuperGrid.PrimaryGrid.Columns[miTodaysColumnIndex].EnsureVisible(true);
        }

        StopProgressBar();

        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
      }
      catch (Exception ex)
      {
        moLogger.Error("frmResourcesGrid_Shown: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      this.SuperGrid.Cursor = System.Windows.Forms.Cursors.Default;
      System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Space sets with the combo duration, Delete clears, and digits 1 to 9 on the top row or
    /// keypad set that many hours, capped at each user's base hours. Help and D0 are matched but do
    /// nothing.
    /// </summary>
    private void SuperGrid_KeyDown(object sender, KeyEventArgs e)
    {
      Logging.TraceEnterMethods(this);

      try
      {
        switch (e.KeyCode)
        {
          case Keys.Space:
            this.SetOrClearSelectedAbsence(true);
            break;

          case Keys.Delete:
            this.SetOrClearSelectedAbsence(false);
            break;

          case Keys.D1:
          case Keys.NumPad1:
            this.SetOrClearSelectedAbsence(true, 1);
            break;

          case Keys.D2:
          case Keys.NumPad2:
            this.SetOrClearSelectedAbsence(true, 2);
            break;

          case Keys.D3:
          case Keys.NumPad3:
            this.SetOrClearSelectedAbsence(true, 3);
            break;

          case Keys.D4:
          case Keys.NumPad4:
            this.SetOrClearSelectedAbsence(true, 4);
            break;

          case Keys.D5:
          case Keys.NumPad5:
            this.SetOrClearSelectedAbsence(true, 5);
            break;

          case Keys.D6:
          case Keys.NumPad6:
            this.SetOrClearSelectedAbsence(true, 6);
            break;

          case Keys.D7:
          case Keys.NumPad7:
            this.SetOrClearSelectedAbsence(true, 7);
            break;

          case Keys.D8:
          case Keys.NumPad8:
            this.SetOrClearSelectedAbsence(true, 8);
            break;

          case Keys.D9:
          case Keys.NumPad9:
            this.SetOrClearSelectedAbsence(true, 9);
            break;

          case Keys.Help:
            break;

          case Keys.D0:
            break;
        }
      }
      catch (Exception ex)
      {
        moLogger.Error("SuperGrid_KeyDown: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Only the base-hours column uses the double editor, so this branch handles exactly that
    /// column: the row's UsersRecord gets the new value and is saved at once, and zero is shown in
    /// red as when rows are built.
    /// </summary>
    private void SuperGrid_EndEdit(object sender, GridEditEventArgs e)
    {
      Logging.TraceEnterMethods(this);

      try
      {
        if(e.EditControl.GetType() == typeof(GridDoubleInputEditControl))
        {
          UsersRecord lcUsersRecord = (UsersRecord)e.GridCell.GridRow.Tag;

          if(lcUsersRecord != null)
          {
            lcUsersRecord.DailyWorkingHours = Convert.ToDouble(e.GridCell.Value);
            moAMEngine.DAOUpdateUser(lcUsersRecord);
          
            if(Convert.ToDouble(e.GridCell.Value) == 0)
            {
              e.GridCell.CellStyles.Default.TextColor = Color.Red;
            }
            else
            {
              e.GridCell.CellStyles.Default.TextColor = Color.Black;
            }
          }
        }
      }
      catch (Exception ex)
      {
        moLogger.Error("SuperGrid_EndEdit: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      Logging.TraceLeaveMethods(this);
    }

    private void cboStartingYear_SelectedIndexChanged(object sender, EventArgs e)
    {
      
      Logging.TraceEnterMethods(this);

      try
      {
        // The combo holds ints, so the comparison detects a real year change; refilling the combo
        // inside SetupForm then selects the new year again and does not rebuild twice.
        if(Convert.ToInt32(cboStartingYear.SelectedItem) != miYear) 
        {
          Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
          StartProgressBar();
          miYear = Convert.ToInt32(cboStartingYear.SelectedItem);
          SetupForm();
          StopProgressBar();
        }
      }
      catch (Exception ex)
      {
        moLogger.Error("cboStartingYear_SelectedIndexChanged: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      Cursor.Current = System.Windows.Forms.Cursors.Default;
      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Saves window settings first, then stops and disposes the lock timer and releases the named
    /// lock; a failure while saving is caught, so the lock is released in every case.
    /// </summary>
    private void frmResourcesGrid_FormClosing(object sender, FormClosingEventArgs e)
    {
      Logging.TraceEnterMethods(this);

      try
      {
        moAMEngine.AppHandler.DynamicSettings.SetFormSettings(this);
      }
      catch (Exception ex)
      {
        moLogger.Error("FormClosing: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      if (this.moLockTimer != null)
      {
        this.moLockTimer.Stop();
        this.moLockTimer.Dispose();
      }
      this.moLockTimer = null; // Clear timer reference

      this.moAMEngine.UnLock(AMEngine.Engine.LockTarget.Utility, Guid.Empty, this.msLockName, false);

      Logging.TraceLeaveMethods(this);
    }

    private void SetGridFooterCell(int piColumnIndex)
    {
      Logging.TraceEnterMethods(this);

      double ldblSum = 0;

      foreach(GridRow lcRow in this.SuperGrid.PrimaryGrid.Rows)
      {
        if(lcRow.Tag != null)
        {
          ldblSum = ldblSum + Convert.ToDouble(lcRow.Cells[piColumnIndex].Value);
        }
      }

      this.SuperGrid.GetCell(miLastGridRowIndex, piColumnIndex).Value = mdblWorkdaySum - ldblSum;

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Builds a new footer row. pbInit true means no footer is in the grid yet, so every row
    /// counts; false leaves out the last row, the current footer. Column 2 gets the sum of base
    /// hours, which is also stored in mdblWorkdaySum; each plain day column gets that sum minus its
    /// booked hours.
    /// </summary>
    private GridRow GetGridFooterRow(Boolean pbInit)
    {
      Logging.TraceEnterMethods(this);
      
      double ldblSum = 0;
      int liRowsCount = this.SuperGrid.PrimaryGrid.Rows.Count;
      
      if(pbInit == false)
      {
        liRowsCount = liRowsCount - 1;
      }

      foreach(GridRow lcRow in this.SuperGrid.PrimaryGrid.Rows)
      {
        if(lcRow.RowIndex < liRowsCount)
        {
          ldblSum = ldblSum + Convert.ToDouble(lcRow.Cells[miFrozenColumnCount - 1].Value);
        }
      }
      
      // One value per column; the frozen name and type columns and weekend or holiday columns stay
      // null, so they show no number.
      object[] loValues = new object[this.SuperGrid.PrimaryGrid.Columns.Count];
      
      for (int lii = 0; lii <= this.SuperGrid.PrimaryGrid.Columns.Count-1; lii++) 
      {
        if (lii == miFrozenColumnCount - 1) 
        {
          loValues[lii] =  ldblSum;
          mdblWorkdaySum = ldblSum;
        }
        else if (lii >= miFrozenColumnCount) 
        {
          // Only day columns without a Tag get a sum, so weekends and holidays show no
          // availability even when absences are stored on them.
          if (this.SuperGrid.PrimaryGrid.Columns[lii].Tag == null)
          {
            double ldblValue = 0;
          
            foreach(GridRow lcRow in this.SuperGrid.PrimaryGrid.Rows)
            {
              if(lcRow.Tag != null)
              {
                ldblValue = ldblValue + Convert.ToDouble(lcRow.Cells[lii].Value);
              }
            }

            loValues[lii] =  mdblWorkdaySum - ldblValue;
          }
        }
      }

      GridRow lcResult = new GridRow(loValues)
      {
        RowHeight = 22
      };

      lcResult.Cells[0].InfoImage = moAMEngine.AppHandler.IconHandler.GetImage("sum", IconHandler.ImageSizes.Size16x16);
      lcResult.Cells[0].InfoText = Handler.LanguageHandler.AllText.Labels.T_Sum;
      lcResult.Cells[1].Value = Handler.LanguageHandler.AllText.Labels.T_Available;
      lcResult.Cells[1].CellStyles.Default.Font = moFontSGbold_larger;
      lcResult.CellStyles.Default.BorderColor.Top = Color.Black;
      lcResult.CellStyles.Default.BorderThickness.Top = 2;
      lcResult.Cells[2].CellStyles.Default.Font = moFontSGbold_larger;
      lcResult.Cells[2].CellStyles.Default.Alignment = AMEngine.Helper.Grid.R;
      lcResult.Cells[2].CellStyles.Default.Padding.Right = 3;
      lcResult.Cells[2].CellStyles.Default.BorderColor.Right = Color.Black;
      lcResult.Cells[2].CellStyles.Default.BorderThickness.Right = 2;
      lcResult.Cells[2].CellStyles.Default.BorderColor.Top = Color.Black;
      lcResult.Cells[2].CellStyles.Default.BorderThickness.Top = 2;

      lcResult.AllowSelection = false;

      // Selectable day footer cells are rendered with the double-input control and centered; a
      // negative value, meaning more hours booked than available, is shown in red.
      Type loCellType = typeof(GridDoubleInputEditControl);
      for (int lii = miFrozenColumnCount; lii <= lcResult.Cells.Count-1; lii++) 
      {
        if (this.SuperGrid.PrimaryGrid.Columns[lii].Tag != null   &&   this.SuperGrid.PrimaryGrid.Columns[lii].Tag.ToString() == "notselectable")
        {
          lcResult.Cells[lii].CellStyles.Default.Background.Color1 = Color.FromArgb(32, Color.LightGray);
        }
        else 
        {
          lcResult.Cells[lii].RenderType = loCellType;
          lcResult.Cells[lii].CellStyles.Default.Alignment = AMEngine.Helper.Grid.C;
          if (Convert.ToDouble(lcResult.Cells[lii].Value) < 0)
          {
            lcResult.Cells[lii].CellStyles.Default.TextColor = Color.Red;
          }
        }
      }

      Logging.TraceLeaveMethods(this);
      return lcResult;
    }

    /// <summary>
    /// Reacts only to changes in column 2. When base hours drop, the user must confirm; on No the
    /// old value is put back and nothing else happens. On Yes the stored absences are adjusted
    /// through the engine with the new value, the UsersRecord is updated and the row is rebuilt
    /// from the database. Any accepted change then rebuilds the footer and sets ValuesChanged.
    /// </summary>
    private void SuperGrid_CellValueChanged(object sender, GridCellValueChangedEventArgs e)
    {
      Logging.TraceEnterMethods(this);

      try
      {
        if (e.GridCell.ColumnIndex == miFrozenColumnCount - 1) 
        { 
          if (Convert.ToDouble(e.NewValue) < Convert.ToDouble(e.OldValue))
          {
            if(moFrmMain.YesNoMsg(this, string.Format("Sie verringern die tägliche Arbeitszeit. Bereits eingetragene{0}Abwesenheitszeiten werden ggf. entsprechend angepasst.{1}Möchten Sie fortfahren?", Environment.NewLine, Environment.NewLine + Environment.NewLine)) == DialogResult.No)
            {
              e.GridCell.Value = e.OldValue;
              return;
            }

            List<KeyValuePair<string, object>> lcWhereList = new List<KeyValuePair<string, object>> {
              new KeyValuePair<string, object>("stunden", e.NewValue)
            };

            moAMEngine.DAOUpdateUserAbsencesByQuery((Record)e.GridCell.GridRow.Tag, lcWhereList);
            ((UsersRecord)e.GridCell.GridRow.Tag).DailyWorkingHours = Convert.ToDouble(e.NewValue);
            // The rebuilt row reads the adjusted absences back, so the grid shows what the engine
            // stored rather than the old cell values.
            e.GridCell.GridPanel.Rows[e.GridCell.RowIndex] = GetGridUserRow((UsersRecord)e.GridCell.GridRow.Tag);
          }
          this.SuperGrid.PrimaryGrid.Rows[this.SuperGrid.PrimaryGrid.Rows.Count - 1] = GetGridFooterRow(false);
          ValuesChanged = true;
        }
      }
      catch (Exception ex)
      {
        moLogger.Error("SuperGrid_CellValueChange: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Asks the engine to delete the absences selected by miYear, then rebuilds the grid even if
    /// the delete failed; the designer keeps this button hidden.
    /// </summary>
    private void btnClearAll_Click(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);

      try
      {
        moAMEngine.DAODeleteUserAbsencesByQuery(miYear);
      }
      catch (Exception ex)
      {
        moLogger.Error("btnClearAll_Click: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      SetupForm();

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Scrolls today's column into view and returns focus to the grid so keyboard entry works right
    /// away.
    /// </summary>
    private void btnToday_Click(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);

      try
      {
        if (miTodaysColumnIndex > 0)
        {
          this.SuperGrid.PrimaryGrid.Columns[miTodaysColumnIndex].EnsureVisible(true);
          this.SuperGrid.Focus();
        }
      }
      catch (Exception ex)
      {
        moLogger.Error("btnToday_Click: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// When the reason editor reports a change, clearing mbFrmIsInitialized makes SetupForm reload
    /// the reason list and captions and rebuild all rows. SetupForm does not set the flag back, so
    /// later rebuilds in this dialog reload them as well.
    /// </summary>
    private void btnEditAbsenceReasons_Click(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);

      try
      {
        frmAbsenceReasonsDialog lcAbReaDialog = new frmAbsenceReasonsDialog();
        lcAbReaDialog.ShowDialog(this.moAMEngine, this, this.moFrmMain, this.cboAbsenceReasons.SelectedIndex);
        if(lcAbReaDialog.RecordEditedOrCreatedOrDeleted == true)
        {
          mbFrmIsInitialized = false;
          SetupForm();
        }
      }
      catch (Exception ex)
      {
        moLogger.Error("btnEditAbsenceReasons_Click: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Changes only the text color: the highlighted item gets black text, the others a color that
    /// contrasts with their reason color.
    /// </summary>
    private void cboAbsenceReasons_DrawItem(object sender, DrawItemEventArgs e)
    {
      Logging.TraceEnterMethods(this);

      if (e.Index > -1)
      {
        try
        {
          ComboBoxEx lcCBEx = (ComboBoxEx)sender;
          if ((e.State & DrawItemState.Selected) == DrawItemState.Selected)
          {
            ((ComboItem)lcCBEx.Items[e.Index]).ForeColor = Color.Black;
          }
          else
          {
            ComboItem lcCbItem = (ComboItem)lcCBEx.Items[e.Index];
            lcCbItem.ForeColor = AMEngine.Helper.ColorFunctions.ContrastColor(lcCbItem.BackColor);
          }
        }
        catch (Exception ex)
        {
          moLogger.Error("cboAbsenceReasons_DrawItem: {0}", ex);
          moFrmMain.HandleException(this, ex);
        }
      }

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Renews the named lock on every interval. On failure the timer stops, so the lock is no
    /// longer renewed while the dialog stays open.
    /// </summary>
    private void moLockTimer_Tick(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);
      try
      {
        this.moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Utility, Guid.Empty, moFrmMain.RecordLockDuration, this.msLockName);
      }
      catch(Exception ex)
      {
        this.moLockTimer.Stop();
        moLogger.Error("moLockTimer_Tick: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Takes the lock at once, then starts a refresh timer whose interval comes from the main form;
    /// assigning through the property hooks the tick handler. If taking the lock throws, no timer
    /// exists and ShowEditDialog rethrows the exception.
    /// </summary>
    private void SetNamedLock()
    {
      Logging.TraceEnterMethods(this);

      // Set Lock
      this.moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Utility, Guid.Empty, moFrmMain.RecordLockDuration, this.msLockName);

      // Set Lock refresher
      this.moLockTimer = new System.Windows.Forms.Timer
      {
        Interval = moFrmMain.RecordLockTimerInterval
      };
      this.moLockTimer.Start();

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Returns focus to the grid after a reason is chosen, so Space, Delete and the digit keys act
    /// on the selection immediately.
    /// </summary>
    private void cboAbsenceReasons_SelectionChangeCommitted(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);
      try
      {
        this.SuperGrid.Focus();
      }
      catch (Exception ex)
      {
        moLogger.Error("cboAbsenceReasons_SelectionChangeCommitted: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Set, Delete and Copy are enabled whenever the selection list is not null; Paste only after a
    /// copy has stored a source.
    /// </summary>
    private void SgCmStrip_Opening(object sender, System.ComponentModel.CancelEventArgs e)
    {
      Logging.TraceEnterMethods(this);
      try
      {
        List<GridCell> lcSelectedCells = this.SuperGrid.GetSelectedElements().GetCells();

        this.miSetAbsence.Enabled = !(lcSelectedCells == null);
        this.miDeleteAbsence.Enabled = this.miSetAbsence.Enabled;
        this.miCopySelectedCells.Enabled = this.miSetAbsence.Enabled;
        this.miPasteSelectedCells.Enabled = !(this.moCopySource == null);
      }
      catch (Exception ex)
      {
        moLogger.Error("SgCmStrip_Opening: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Groups the selected cells, taken in the grid's order, into per-column lists: a new list
    /// starts whenever the column index differs from the previous cell's. A jump of more than one
    /// column sets mbCopySourceContainsLockedColumns; with pbIncludeLockedCells each skipped column
    /// gets a one-cell placeholder list from the current row. Rows 10 and 11 of columns 5 and 8
    /// give lists [10,5 11,5], [10,6], [10,7], [10,8 11,8].
    /// </summary>
    private void FillArrayListWithSelectedCells(ref System.Collections.ArrayList roAL, bool pbIncludeLockedCells)
    {
      Logging.TraceEnterMethods(this);

      roAL = new System.Collections.ArrayList();

      int liOldCICounter = -1;
      bool lbNewRowNeeded = false;
      
      List<GridCell> lcSelectedCells = this.SuperGrid.PrimaryGrid.GetSelectedElements().GetCells();

      foreach (GridCell lcGC in lcSelectedCells)
      {
        if(liOldCICounter == -1)
        {
          lbNewRowNeeded = true;
        }
        else if(lcGC.ColumnIndex - liOldCICounter > 1)
        {
          this.mbCopySourceContainsLockedColumns = true;
          
          if(pbIncludeLockedCells)
          {
            for (int lii = liOldCICounter + 1; lii <= lcGC.ColumnIndex - 1; lii++) 
            {
              roAL.Add(new System.Collections.ArrayList());
              ((System.Collections.ArrayList)roAL[roAL.Count - 1]).Add(this.SuperGrid.PrimaryGrid.GetCell(lcGC.RowIndex, lii)); 
            }
            roAL.Add(new System.Collections.ArrayList());
          }
          else
          {
            lbNewRowNeeded = true;  
          }
        }
        else if(liOldCICounter != lcGC.ColumnIndex)
        {
          lbNewRowNeeded = true;  
        }

        liOldCICounter = lcGC.ColumnIndex;
        
        if(lbNewRowNeeded == true)
        {
          lbNewRowNeeded = false;
          roAL.Add(new System.Collections.ArrayList());
        }
        
        ((System.Collections.ArrayList)roAL[roAL.Count - 1]).Add(lcGC);
      }

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Accepts only a rectangular block: every list must start on the same row as the first list
    /// and have its length, unless its column header is bold, which marks the one-cell placeholder
    /// lists for weekend and holiday columns. Otherwise a message is shown and true is returned.
    /// </summary>
    private bool IsMultiselect(System.Collections.ArrayList poAL)
    {
      Logging.TraceEnterMethods(this);

      bool lbResult = false;
      int liOldRI = -1;
      int liOldCount = -1;
      
      foreach(System.Collections.ArrayList loAL in poAL)
      {
        if(liOldRI == -1)
        {
          liOldRI = ((GridCell)loAL[0]).RowIndex;
          liOldCount = loAL.Count;
        }
        else if(((GridCell)loAL[0]).RowIndex != liOldRI   ||   (loAL.Count != liOldCount   &&   ((GridCell)loAL[0]).GridColumn.HeaderStyles.Default.Font.Bold == false))
        {
          moFrmMain.InfoMsgDialog(this, string.Format("Eine Mehrfachauswahl wird nicht unterstützt.{0}Bitte markieren Sie einen Bereich.", Environment.NewLine));
          lbResult = true;
          break;  
        }
      }

      Logging.TraceLeaveMethods(this);
      return lbResult;
    }

    /// <summary>
    /// Clears the previous copy, then stores according to the selection: cells, checked for a
    /// rectangle, which on failure clears the selection and stores nothing; whole rows; or whole
    /// columns, gathered as cells like a cell copy. The hidden lock checkbox is checked in the
    /// designer, so placeholder columns are included by default.
    /// </summary>
    private void miCopySelectedCells_Click(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);

      try
      {
        this.moCopySource = null;
        this.meCopyMode = eGridCopyMode.NONE;
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

        GridPanel lcGridPanel = this.SuperGrid.PrimaryGrid;

        if (lcGridPanel.SelectedCellCount > 0)
        {
          this.mbCopySourceContainsLockedColumns = false;
          
          FillArrayListWithSelectedCells(ref this.moCopySource, this.chkCopyLockedCells.Checked);
          
          if(IsMultiselect(this.moCopySource) == true)
          {
            this.moCopySource = null;
            lcGridPanel.ClearSelectedCells();
            return;
          }

          this.meCopyMode = eGridCopyMode.CELLS;
        }
        else if (lcGridPanel.SelectedRowCount > 0)
        {
          this.moCopySource = new System.Collections.ArrayList();
          foreach(GridRow lcGR in lcGridPanel.SelectedRows)
          {
            this.moCopySource.Add(lcGR);
          }
          this.meCopyMode = eGridCopyMode.ROWS;
        }
        else if (lcGridPanel.SelectedColumnCount > 0)
        {
          FillArrayListWithSelectedCells(ref this.moCopySource, this.chkCopyLockedCells.Checked);
          this.meCopyMode = eGridCopyMode.COLUMNS;
        }
      }
      catch (Exception ex)
      {
        moLogger.Error("miCopySelectedCells_Click: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }
      finally
      {
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
      }

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Copies source list lii minus the first column down from piFirstRowIndex into column lii plus
    /// miPasteColumnOffset. When pasting into locked cells is not allowed, unselectable target
    /// cells are skipped by raising the offset, which then shifts all later columns of the call. An
    /// empty source cell clears the target's absence; an absence is copied with value, colors and
    /// reason through SetCellAbsence.
    /// </summary>
    private void PasteSelectedCells(int piFirstRowIndex, int piLastRowIndex, int piFirstColumnIndex, int piLastColumnIndex, bool pbPasteIntoLockedCells)
    {
      Logging.TraceEnterMethods(this);

      for (int lii = piFirstColumnIndex; lii <= piLastColumnIndex; lii++)
      {
        System.Collections.ArrayList loAL = (System.Collections.ArrayList)this.moCopySource[lii - piFirstColumnIndex];
        int liRowIndex = piFirstRowIndex;

        foreach (GridCell lcTargetCell in loAL)
        {
          GridCell lcGC = this.SuperGrid.PrimaryGrid.GetCell(liRowIndex, lii + this.miPasteColumnOffset);

          if(pbPasteIntoLockedCells == false)
          {
            while(lcGC.AllowSelection == false)
            {
              this.miPasteColumnOffset++;
              lcGC = this.SuperGrid.PrimaryGrid.GetCell(liRowIndex, lii + this.miPasteColumnOffset);
            }
          }

          // Stops the column at the footer row or below piLastRowIndex, so a repeated block never
          // writes past its own tile.
          if (lcGC.RowIndex >= miLastGridRowIndex   ||   lcGC.RowIndex > piLastRowIndex)
          {
            break;
          }

          if(lcTargetCell.Tag == null)
          {
            this.DeleteCellAbsence(lcGC);
          }
          else if(lcGC.AllowSelection == true)
          {
            lcGC.Value = lcTargetCell.Value;
            lcGC.CellStyles.Default.Background.Color1 = lcTargetCell.CellStyles.Default.Background.Color1;
            lcGC.CellStyles.Default.TextColor = lcTargetCell.CellStyles.Default.TextColor;
            this.SetCellAbsence(lcGC, ((UserAbsencesRecord)((object[])lcTargetCell.Tag)[0]).ReasonID, ((UserAbsencesRecord)((object[])lcTargetCell.Tag)[0]).Reason);
          }
          liRowIndex++;
        }
      }
      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Returns the first header line, the weekday abbreviation; frozen columns have one-line names
    /// and return them whole.
    /// </summary>
    private string GetColumnName(GridCell poGC)
    {
      return poGC.GridColumn.Name.Split(new char[] { '\r', '\n' })[0];
    }

    /// <summary>
    /// Pastes the copied block so its first column lands on the first target column with the same
    /// weekday abbreviation as the source's first column, then searches again after that block for
    /// the next matching weekday, until none remains in the target range. Rows repeat as in the
    /// plain paste. A message appears only when the very first search finds no match.
    /// </summary>
    private void PasteSelectedCellsByWeekdays()
    {
      Logging.TraceEnterMethods(this);

      int liRowCount = ((ArrayList)moCopySource[0]).Count;
      int liColumnCount = moCopySource.Count;

      int liTargetRowCount = ((ArrayList)moCopyTarget[0]).Count;

      // Integer division sets how many whole blocks fit the target rows, and one pass is added for
      // the rest. Source 2 rows and target 5 give 2, rest 5 - 4 = 1, three passes covering 2, 2
      // and 1 rows; target 4 gives rest 0, and the third pass is skipped because its last row lies
      // before its first.
      int liRowCounter = (int)Math.Round(Math.Truncate((double)(liTargetRowCount / liRowCount)));
      liRowCounter = (liRowCounter < 1 ? 1 : liRowCounter);
      int liRestRows = ((liTargetRowCount - liRowCount) < 0 ? 0 : liTargetRowCount - liRowCount * liRowCounter);
      liRowCounter += 1;

      String lsFirstColumnName = this.GetColumnName((GridCell)((ArrayList)moCopySource[0])[0]);
      int liFirstTargetColumnIndex = ((GridCell)((ArrayList)moCopyTarget[0])[0]).ColumnIndex;
      bool lbSearchTagetColumn = true;

      int liTargetColumnIndex = 0;
      GridPanel loGridPanel = this.SuperGrid.PrimaryGrid;

      do
      {
        if(lbSearchTagetColumn == false)
        {
          liFirstTargetColumnIndex = liTargetColumnIndex + 1;
        }
        // The first target row is taken from the current selection on every block, so every
        // weekday block starts on the same row.
        int liFirstTargetRowIndex = loGridPanel.GetSelectedElements().GetCells()[0].RowIndex;
        int liLastTargetRowIndex = liFirstTargetRowIndex + liRowCount - 1;

        bool lbColumnFound = false;

        for (int liii = liFirstTargetColumnIndex; liii <= ((GridCell)((ArrayList)moCopyTarget[moCopyTarget.Count - 1])[0]).ColumnIndex; liii++)
        {
          String lsColumnName = GetColumnName(loGridPanel.GetCell(liFirstTargetRowIndex, liii));
          
          if(lsColumnName == lsFirstColumnName)
          {
            liFirstTargetColumnIndex = liii;
            lbColumnFound = true;
            break;
          }
        }

        if (lbColumnFound == true)
        {
          lbSearchTagetColumn = false;
        }
        else
        {
          if (lbSearchTagetColumn == false)
          {
            break;
          }
          MessageBoxEx.Show(this, string.Format("Der Starttag '{0}' wurde nicht in der Zielmarkierung gefunden!", lsFirstColumnName), "Einfügen", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
          break;
        }

        // Last column of this block: with a five-column source starting on a Monday column, the
        // block ends four columns later and the next search starts right after it.
        liTargetColumnIndex = liFirstTargetColumnIndex + liColumnCount -1;

        for (int liii = 1; liii <= liRowCounter; liii++)
        {
          liFirstTargetRowIndex = (liii == 1 ? liFirstTargetRowIndex : liLastTargetRowIndex + 1);
          if (liii > 1)
          {
            liLastTargetRowIndex = ((liii == liRowCounter) ? liLastTargetRowIndex + liRestRows : liLastTargetRowIndex + liRowCount);
          }
        
          if (liLastTargetRowIndex >= liFirstTargetRowIndex )
          {
            for (int liColumn = liFirstTargetColumnIndex; liColumn <= liTargetColumnIndex; liColumn++)
            {
              // A block reaching past the target range ends the whole paste in the last row pass;
              // in earlier passes it only ends that pass.
              if(liColumn > ((GridCell)((ArrayList)moCopyTarget[moCopyTarget.Count - 1])[0]).ColumnIndex)
              {
                if(liii == liRowCounter)
                {
                  return;
                }
                else
                {
                  break;
                }
              }

              System.Collections.ArrayList loAL = (System.Collections.ArrayList)moCopySource[liColumn - liFirstTargetColumnIndex];
              int liRowIndex = liFirstTargetRowIndex;

              foreach (GridCell lcTargetCell in loAL)
              {
                GridCell lcGC = loGridPanel.GetCell(liRowIndex, liColumn);

                if (lcGC.RowIndex >= miLastGridRowIndex   ||   lcGC.RowIndex > liLastTargetRowIndex)
                {
                  break;
                }

                if(lcTargetCell.Tag == null)
                {
                   this.DeleteCellAbsence(lcGC);
                }
                else if (lcGC.AllowSelection == true)
                {
                  lcGC.Value = lcTargetCell.Value;
                  lcGC.CellStyles.Default.Background.Color1 = lcTargetCell.CellStyles.Default.Background.Color1;
                  lcGC.CellStyles.Default.TextColor = lcTargetCell.CellStyles.Default.TextColor;
                  this.SetCellAbsence(lcGC, ((UserAbsencesRecord)((object[])lcTargetCell.Tag)[0]).ReasonID, ((UserAbsencesRecord)((object[])lcTargetCell.Tag)[0]).Reason);
                }
                liRowIndex++;
              }
            }
          }
        }
      }
      while(true);

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Runs the paste for the mode of the last copy. For CELLS the target is gathered like the
    /// source: a single copied cell goes into every target cell, a target of several columns is
    /// pasted by weekdays, and a single target column is tiled from its first cell. ROWS and
    /// COLUMNS modes are handled below; afterwards the selection is cleared and the footer rebuilt.
    /// </summary>
    private void miPasteSelectedCells_Click(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);

      try
      {
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

        GridPanel lcGridPanel = this.SuperGrid.PrimaryGrid;

        if (this.meCopyMode == eGridCopyMode.CELLS)
        {
          this.miPasteColumnOffset = 0;

          // Placeholders are gathered in the target only when the source had locked gaps, so
          // source and target lists correspond column for column.
          this.FillArrayListWithSelectedCells(ref this.moCopyTarget, this.mbCopySourceContainsLockedColumns);
          
          if (this.moCopyTarget.Count == 0) 
          {
            MessageBoxEx.Show(this, "Die Zielmarkierung enthält keine selektierbaren Zellen!", "Einfügen", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            return;
          }

          // One copied cell is pasted into each target cell separately, updating only that
          // column's footer value, and the method returns before the general footer rebuild.
          if (moCopySource.Count == 1 && ((ArrayList)moCopySource[0]).Count == 1)
          {
            foreach (ArrayList loAL in this.moCopyTarget)
            {
              foreach (GridCell lcGC in loAL)
              {
                PasteSelectedCells(lcGC.RowIndex, lcGC.RowIndex, lcGC.ColumnIndex, lcGC.ColumnIndex, true);
                this.SetGridFooterCell(lcGC.ColumnIndex);
              }
            }
            return;
          }

          // Check
          if(IsMultiselect(this.moCopyTarget) == true)
          {
            return;
          }

          
          if (moCopyTarget.Count > 1)
          {
            this.PasteSelectedCellsByWeekdays();
            lcGridPanel.Rows[miLastGridRowIndex] = this.GetGridFooterRow(false);
            return;
          }

          // Only a single-cell target is checked for overwriting: the area the source will cover
          // from that cell is scanned, and any cell with an absence triggers a confirmation.
          bool lbPasteOverExistingEntries = false;
          if (moCopyTarget.Count == 1   &&   ((ArrayList)moCopyTarget[0]).Count == 1)
          {
            int liFirstTargetColumnCounter = ((GridCell)((ArrayList)moCopyTarget[0])[0]).ColumnIndex;
            int liFirstTargetRowIndex = ((GridCell)((ArrayList)moCopyTarget[0])[0]).RowIndex;

            for (int liColumn = 0, loopTo = moCopySource.Count - 1; liColumn <= loopTo; liColumn++)
            {
              for (int liRow = 0, loopTo1 = ((ArrayList)moCopySource[0]).Count - 1; liRow <= loopTo1; liRow++)
              {
                if (lcGridPanel.GetCell(liFirstTargetRowIndex + liRow, liFirstTargetColumnCounter + liColumn).Tag != null)
                {
                  lbPasteOverExistingEntries = true;
                  break;
                }
              }
              if (lbPasteOverExistingEntries == true)
              {
                break;
              }
            }
          }

          bool lbDoPaste = true;
          if (lbPasteOverExistingEntries)
          {
            lbDoPaste = moFrmMain.YesNoMsg(this, string.Format(Handler.LanguageHandler.AllText.Messages.Questions.T1_OverwriteRessourceYN, Environment.NewLine + Environment.NewLine)) == DialogResult.Yes;
          }
          if (lbDoPaste == true)
          {
            int liRowCount = ((ArrayList)moCopySource[0]).Count;
            int liColumnCount = moCopySource.Count;

            int liTargetRowCount = ((ArrayList)moCopyTarget[0]).Count;
            int liTargetColumnCount = moCopyTarget.Count;

            // Rows and columns are tiled the same way: whole repeats by integer division plus one
            // pass for the rest. A single target column against a three-column source gives 1
            // repeat and rest 0, so the full source width is pasted from the target column.
            int liRowCounter = (int)Math.Round(Math.Truncate((double)(liTargetRowCount / liRowCount)));
            liRowCounter = (liRowCounter < 1 ? 1 : liRowCounter);
            int liRestRows = ((liTargetRowCount - liRowCount) < 0 ? 0 : liTargetRowCount - liRowCount * liRowCounter);
            liRowCounter = liRowCounter + 1;

            int liColumnCounter = (int)Math.Round(Math.Truncate((double)(liTargetColumnCount / liColumnCount)));
            liColumnCounter = (liColumnCounter < 1 ? 1 : liColumnCounter);
            int liRestColumns = ((liTargetColumnCount - liColumnCount) < 0 ? 0 : liTargetColumnCount - liColumnCount * liColumnCounter);
            liColumnCounter = liColumnCounter + 1;
            int liFirstTargetRowIndex = ((GridCell)lcGridPanel.GetSelectedCells().ElementAt<GridElement>(0)).RowIndex;
            int liLastTargetRowIndex = liFirstTargetRowIndex + liRowCount - 1;

            for (int liRow = 1; liRow <= liRowCounter; liRow++)
            {
              liFirstTargetRowIndex = (liRow == 1 ? liFirstTargetRowIndex : liLastTargetRowIndex + 1);
              if (liRow > 1)
              {
                liLastTargetRowIndex = ((liRow == liRowCounter) ? liLastTargetRowIndex + liRestRows : liLastTargetRowIndex + liRowCount);
              }

              if (liLastTargetRowIndex >= liFirstTargetRowIndex)
              {
                int liFirstTargetColumnCounter = ((GridCell)lcGridPanel.GetSelectedCells().ElementAt<GridElement>(0)).ColumnIndex;
                int liLastTargetColumnCounter = liFirstTargetColumnCounter + liColumnCount - 1;

                for (int liColumn = 1; liColumn <= liColumnCounter; liColumn++)
                {
                  liFirstTargetColumnCounter = (liColumn == 1 ? liFirstTargetColumnCounter : liLastTargetColumnCounter + 1);
                  if (liColumn == 1)
                  {
                    // The skip offset restarts at the first column block of every row pass, so
                    // each pass begins at the selected column.
                    this.miPasteColumnOffset = 0;
                  }
                  else
                  {
                    liLastTargetColumnCounter = ((liColumn == liColumnCounter) ? liLastTargetColumnCounter + liRestColumns : liLastTargetColumnCounter + liColumnCount);
                  }

                  if (liLastTargetColumnCounter >= liFirstTargetColumnCounter)
                  {
                    // The hidden checkbox is checked in the designer, so by default locked target
                    // columns are not skipped; they get no new absence, though an empty source
                    // cell still clears one stored there.
                    this.PasteSelectedCells(liFirstTargetRowIndex, liLastTargetRowIndex, liFirstTargetColumnCounter, liLastTargetColumnCounter, this.chkPasteIntoEmptyCells.Checked);
                  }
                }
              }
            }
          }
        }
        else if (this.meCopyMode == eGridCopyMode.ROWS)
        {
          // One less than the first selected row, because the loop increments before using it;
          // with nothing selected it stays -1 and pasting starts at row 0.
          int liFirstTargetRowIndex = -1;
          if (lcGridPanel.SelectedCellCount > 0)
          {
            liFirstTargetRowIndex = ((GridCell)lcGridPanel.GetSelectedCells().ElementAt<GridElement>(0)).RowIndex - 1;
          }
          else if(lcGridPanel.SelectedRowCount > 0)
          {
            liFirstTargetRowIndex = ((GridRow)lcGridPanel.GetSelectedRows().ElementAt<GridElement>(0)).RowIndex - 1;
          }

          if (liFirstTargetRowIndex >= -1)
          {
            for (int liii = 0, loopTo2 = this.moCopySource.Count - 1; liii <= loopTo2; liii++)
            {
              liFirstTargetRowIndex++;
              // The bound check uses >=, so the footer row index itself is never reached.
              if (liFirstTargetRowIndex >= miLastGridRowIndex)
              {
                break;
              }

              foreach (GridCell liTargetCell in ((GridRow)this.moCopySource[liii]).Cells)
              {
                // Only selectable source cells to the right of the frozen columns are copied, each
                // into the same column of the target row.
                if (liTargetCell.ColumnIndex > miFrozenColumnCount)
                {
                  if (liTargetCell.AllowSelection == true)
                  {
                    GridCell lcGC = lcGridPanel.GetCell(liFirstTargetRowIndex, liTargetCell.ColumnIndex);
                    if(liTargetCell.Tag == null)
                    {
                      if(lcGC.RowIndex < miLastGridRowIndex)
                      { 
                        this.DeleteCellAbsence(lcGC);
                      }
                    }
                    else
                    {
                      lcGC.Value = liTargetCell.Value;
                      lcGC.CellStyles.Default.Background.Color1 = liTargetCell.CellStyles.Default.Background.Color1;
                      lcGC.CellStyles.Default.TextColor = liTargetCell.CellStyles.Default.TextColor;
                      this.SetCellAbsence(lcGC, ((UserAbsencesRecord)((object[])liTargetCell.Tag)[0]).ReasonID, ((UserAbsencesRecord)((object[])liTargetCell.Tag)[0]).Reason);
                    }
                  }
                }
              }
            }
          }
        }
        else if (this.meCopyMode == eGridCopyMode.COLUMNS)
        {
          // Gathers the target like a cell copy and pastes by weekdays; without any selected cell
          // or column the start stays -1 and nothing is pasted.
          int liFirstTargetColumnIndex = -1;
          if (lcGridPanel.SelectedCellCount > 0)
          {
            liFirstTargetColumnIndex = ((GridCell)lcGridPanel.GetSelectedCells().ElementAt<GridElement>(0)).ColumnIndex - 1;
          }
          else if (lcGridPanel.SelectedColumnCount > 0)
          {
            liFirstTargetColumnIndex = ((GridColumn)lcGridPanel.GetSelectedColumns().ElementAt<GridElement>(0)).ColumnIndex - 1;
          }

          if (liFirstTargetColumnIndex > -1)
          {
            this.FillArrayListWithSelectedCells(ref this.moCopyTarget, this.mbCopySourceContainsLockedColumns);
            PasteSelectedCellsByWeekdays();
          }
        }

        // Clearing the selection and rebuilding the footer once covers every cell the paste
        // changed.
        GridPanel loGridPanel = this.SuperGrid.PrimaryGrid;
        loGridPanel.ClearSelectedCells();
        loGridPanel.Rows[miLastGridRowIndex] = this.GetGridFooterRow(false);

      }
      catch (Exception ex)
      {
        moLogger.Error("miPasteSelectedCells_Click: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }
      finally
      {
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
      }

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Deletes a day cell's stored absence at once with one engine call, then empties the cell;
    /// cells without a Tag and frozen columns are left unchanged.
    /// </summary>
    private void DeleteCellAbsence(GridCell poTargetCell)
    {
      Logging.TraceEnterMethods(this);

      System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

      if(poTargetCell.ColumnIndex >= this.miFrozenColumnCount)
      {
        if (poTargetCell.Tag != null)
        {
          moAMEngine.DAODeleteUserAbsencesByRecords(new List<UserAbsencesRecord>() { (UserAbsencesRecord)((object[])poTargetCell.Tag)[0] });
          poTargetCell.Tag = null;
          poTargetCell.Value = null;
          poTargetCell.CellStyles.Default.Background.Color1 = Color.White;
        }
      }
      
      System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Writes an absence for one target cell from values already copied into it: the value, capped
    /// at the row user's base hours, becomes the hours, and the cell's background becomes the
    /// record color. A previous record on the cell is deleted just before the new one is created. A
    /// pasted 8,00 for a user with base 6 becomes 6,00.
    /// </summary>
    private void SetCellAbsence(GridCell poTargetCell, System.Guid poSourceReasonID, string psSourceReason)
    {
      Logging.TraceEnterMethods(this);

      System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

      if (poTargetCell.ColumnIndex >= miFrozenColumnCount)
      {
        List<UserAbsencesRecord> lcUARsNew = new List<UserAbsencesRecord>();
        List<UserAbsencesRecord> lcUARsOld = new List<UserAbsencesRecord>();

        if (poTargetCell.Tag != null)
        {
          lcUARsOld.Add((UserAbsencesRecord)((object[])poTargetCell.Tag)[0]);
        }

        double ldWorkdays = ((UsersRecord)this.SuperGrid.PrimaryGrid.Rows[poTargetCell.RowIndex].Tag).DailyWorkingHours;
        // The copied value is a two-decimal string and is compared after parsing; only when it
        // exceeds the base hours is it replaced by the number itself.
        poTargetCell.Value = (ldWorkdays < Convert.ToDouble(poTargetCell.Value) ? ldWorkdays : poTargetCell.Value);

        if(Convert.ToDouble(poTargetCell.Value) > 0)
        {
          poTargetCell.Value = string.Format("{0:f}", poTargetCell.Value);

          UserAbsencesRecord lcUAR = new UserAbsencesRecord();
          lcUAR.ID = System.Guid.NewGuid();
          lcUAR.UserID = ((UsersRecord)poTargetCell.GridRow.Tag).ID;
          lcUAR.ReasonID = poSourceReasonID;
          lcUAR.Year = Convert.ToInt32(poTargetCell.GridColumn.DataPropertyName.Substring(poTargetCell.GridColumn.DataPropertyName.Length - 4, 4));
          lcUAR.DayOfYear = GetDayOfYear(poTargetCell.ColumnIndex);
          lcUAR.AbsenceDate = DateTime.Parse(poTargetCell.GridColumn.DataPropertyName);
          lcUAR.Hours = Convert.ToDouble(poTargetCell.Value);
          lcUAR.Color = poTargetCell.CellStyles.Default.Background.Color1.ToArgb();
          lcUAR.Reason = psSourceReason;
          lcUAR.CreatedBy = moAMEngine.CurrentWinUser;

          lcUARsNew.Add(lcUAR);

          poTargetCell.Tag = new object[] {lcUAR, null};
          moSTP = new sgCellSuperTooltipProvider(poTargetCell);
          ((object[])poTargetCell.Tag)[1] = moSTP;
          SuperTooltip.SetSuperTooltip(moSTP, new SuperTooltipInfo
            {
              HeaderText = GetTooltipHeaderText(poTargetCell) + ": ", 
              BodyImage = moAMEngine.AppHandler.IconHandler.GetImage("user", IconHandler.ImageSizes.Size24x24), 
              BodyText = poTargetCell.GridRow.Cells[1].Value.ToString() + " - " + lcUAR.Reason
            });
        }
        else 
        {
          poTargetCell.Value = null;
          poTargetCell.CellStyles.Default.Background.Color1 = Color.White;
        }

        if(lcUARsNew.Count > 0) 
        {
          if(lcUARsOld.Count > 0) 
          {
            moAMEngine.DAODeleteUserAbsencesByRecords(lcUARsOld);
          }
          moAMEngine.DAOCreateUserAbsences(lcUARsNew);
          ValuesChanged = true;
        }
      }
      System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;

      Logging.TraceLeaveMethods(this);
    }

    /// <summary>
    /// Column 2 must stay selectable for editing, so its cells are dropped from every selection
    /// here; set, clear, copy and paste therefore never include the base hours.
    /// </summary>
    private void SuperGrid_SelectionChanged(object sender, GridEventArgs e)
    {
      Logging.TraceEnterMethods(this);

      try
      {
        foreach(GridCell lcGC in this.SuperGrid.PrimaryGrid.GetSelectedCells())
        {
          if(lcGC.ColumnIndex == miFrozenColumnCount - 1)
          {
            lcGC.IsSelected = false;
          }
        }
      }
      catch (Exception ex)
      {
        moLogger.Error("SuperGrid_SelectionChanged: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      Logging.TraceLeaveMethods(this);
    }

    private void miSetAbsence_Click(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);

      try
      {
        SetOrClearSelectedAbsence(true);
      }
      catch (Exception ex)
      {
        moLogger.Error("miSetAbsence_Click: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      Logging.TraceLeaveMethods(this);
    }

    private void miDeleteAbsence_Click(object sender, EventArgs e)
    {
      Logging.TraceEnterMethods(this);

      try
      {
        SetOrClearSelectedAbsence(false);
      }
      catch (Exception ex)
      {
        moLogger.Error("miDeleteAbsence_Click: {0}", ex);
        moFrmMain.HandleException(this, ex);
      }

      Logging.TraceLeaveMethods(this);
    }

    #region sgCellSuperTooltipProvider class

    /// <summary>
    /// Adapts a grid cell to the tooltip provider interface: Show and Hide raise the interface
    /// events, and the rectangle property gives the cell's bounds on screen. One instance is
    /// created for each absence cell and kept in slot 1 of the cell's Tag.
    /// </summary>
    class sgCellSuperTooltipProvider: System.ComponentModel.Component, ISuperTooltipInfoProvider
    {
      public event EventHandler DisplayTooltip;
      public event EventHandler HideTooltip;

      public GridCell moGridCell;

      public sgCellSuperTooltipProvider(GridCell poCell)
      {
        moGridCell = poCell;
      }

      public void Show()
      {
        if(DisplayTooltip != null)
        {
          DisplayTooltip(this, new EventArgs());
        }
      }

      public void Hide()
      {
        if(HideTooltip != null)
        {
          HideTooltip(this, new EventArgs());
        }
      }

      /// <summary>
      /// Cell bounds are relative to the grid control, so only the location is converted to screen
      /// coordinates and the size is kept.
      /// </summary>
      public Rectangle ComponentRectangle 
      {
        get  
        {
          Rectangle rc = this.moGridCell.Bounds;
          rc.Location = this.moGridCell.SuperGrid.PointToScreen(rc.Location); 
          return rc;
        }
      }
    }

    #endregion sgCellSuperTooltipProvider class

    #endregion Methods
  }
}
