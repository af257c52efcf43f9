/*
 * Shows archive records in a DevComponents AdvTree as a hierarchy under one root node, and lets
 * the user create, edit and delete groups and move archives and groups by drag and drop. Records
 * come from the engine's DAOReadAllArchives, go through buildAdvTree and BuildAdvTreeRec, and each
 * record ends up in the Tag of its node. The root node's Tag stays null, and the rest of the code
 * reads that as "top level", which is a Parent of Guid.Empty. Before a change takes effect,
 * IsArchivesGroupDeleted re-reads the record by ID; if the record is gone, the action stops and
 * the tree is reloaded. Reloads and edits suspend the main form's assessment auto-refresh and
 * resume it afterwards. Assigning the tree to moEventTree in the constructor is what hooks up the
 * double-click and drag-and-drop handlers.
 */
using static PritaNex.Handler;
using AMEngine;
using RenvaTix.GUI.ModalForms;
using auditDAO.Records;
using DevComponents.AdvTree;
using DevComponents.DotNetBar;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using ColumnHeader = DevComponents.AdvTree.ColumnHeader;

namespace RenvaTix.GUIControllers
{
    /// <summary>
    /// The base class gets the same AdvTree as moTree, and this class keeps a second reference in
    /// moEventTree so that its property setter can attach this class's own event handlers.
    /// </summary>
    public class TreeArchiveController : TreeRecordController<ArchivesRecord>
    {
        public TreeArchiveController(Engine poAMEngine, AdvTree poAdvTree, frmMain poFrmMain) : base(poAMEngine, poAdvTree, poFrmMain)
        {
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);

            // This runs the moEventTree setter, which subscribes the double-click, drag-feedback,
            // before-drop and after-drop handlers. Without this assignment the tree shows data but
            // does not react to those events.
            moEventTree = poAdvTree;

            RenviVik.Logging.TraceLeaveMethods(this, string.Empty);
        }

        #region Properties

        /// <summary>
        /// The moLogger override returns this logger, so the event handlers log under this class's
        /// name.
        /// </summary>
        private readonly NLog.Logger _Logger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Backing field for moEventTree. It should only be set through that property, so that
        /// handlers are detached from the old tree and attached to the new one.
        /// </summary>
        private AdvTree _moEventTree;

	    protected override NLog.Logger moLogger { get { return _Logger; } }
	
	    #endregion

        #region public Functions

        /// <summary>
        /// Prüft vor einer Aktion ob die aktuelle ArchivGruppe vor Ausführung der Aktion gelöscht wurde
        /// </summary>
        /// <param name="poArR">Eientlicher Archivierungsgruppen Datensatz</param>
        /// <param name="pbShowDeletedMessageBox">Zeigt an ob Eine Info-Messagebox angezeigt werden soll</param>
        /// <param name="pbReloadData">Zeigt an ob die Archivdatensätze neu geladen werden sollen wenn die Archivgruppe nicht mehr vorhanden ist</param>
        public bool IsArchivesGroupDeleted(ArchivesRecord poArR, Boolean pbShowDeletedMessageBox = true, Boolean pbReloadData = true)
        {
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);

            Boolean bValue = false;
            // The record is looked up again by ID instead of trusting the passed-in copy. A null
            // result means the row no longer exists in the database. Nothing here checks IsGroup,
            // so the check works for archives as well as groups.
            ArchivesRecord poAr = moAMEngine.DAOReadArchive(poArR.ID);

            if (poAr == null)
            {
                if (pbShowDeletedMessageBox)
                {
                    // The name comes from the caller's stale copy, because the database returned
                    // nothing to read it from.
                    moFrmMain.InfoMsgDialog(moFrmMain, string.Format(LanguageHandler.AllText.Messages.Informations.T1_GroupIsDeleted, poArR.Name));
                }

                // The drop handler passes false for both flags, so it can test each dragged node
                // silently without a dialog or a rebuild in the middle of a drop.
                if (pbReloadData)
                {
                    // Alle Archivierungsgruppen Daten neu laden
                    ReloadArchivesData();
                }

                // True means "gone", so callers that get true stop their action.
                bValue = true;
            }

            RenviVik.Logging.TraceLeaveMethods(this, string.Empty);
            return bValue;
        }
        
        /// <summary>
        /// Walks the whole subtree recursively and calls EnsureVisible on every node whose record
        /// is a group.
        /// </summary>
        protected override void ExpandAllGroupNodes(Node poNode)
        {
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);

            // The root has a null Tag, so it is skipped here, but its children are still visited
            // by the loop below.
            if (poNode.Tag != null && ((ArchivesRecord)poNode.Tag).IsGroup)
            {
                poNode.EnsureVisible();
            }

            foreach (Node oChldNde in poNode.Nodes)
            {
                ExpandAllGroupNodes(oChldNde);
            }

            RenviVik.Logging.TraceLeaveMethods(this, string.Empty);
        }
        #endregion


        /// <summary>
        /// Builds the four columns (name, description, archive date, creator) and then loads the
        /// data. Columns have to exist before the first build, because node cells are matched to
        /// columns by position.
        /// </summary>
        protected override void SetupControls()
        {
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);

            // The image list supplies the keys "root", "archive_group" and "archive" that
            // buildAdvTree and SetNodeProperties assign to nodes.
            moTree.ImageList = moAMEngine.AppHandler.IconHandler.ImageList();

            // Spalten der ArchivTree Datentabelle setzen
            ColumnHeader oClmHdr = new ColumnHeader(LanguageHandler.AllText.Labels.T_Name);
            // The Tag holds a FieldInfo found by reflection. GetField finds only public fields, so
            // it returns null if ArchivesRecord exposes Name as a property instead.
            oClmHdr.Tag = typeof(ArchivesRecord).GetField("Name");
            // The absolute widths are pixels: 250 + 300 + 115 + 115 gives the tree 780 pixels of
            // columns.
            oClmHdr.Width.Absolute = 250;
            moTree.Columns.Add(oClmHdr);

            oClmHdr = new ColumnHeader(LanguageHandler.AllText.Labels.T_Description);
            oClmHdr.Tag = typeof(ArchivesRecord).GetField("Description");
            oClmHdr.Width.Absolute = 300;
            moTree.Columns.Add(oClmHdr);

            oClmHdr = new ColumnHeader(LanguageHandler.AllText.Labels.T_ArchiveDate);
            oClmHdr.Tag = typeof(ArchivesRecord).GetField("CreateDate");
            oClmHdr.Width.Absolute = 115;
            moTree.Columns.Add(oClmHdr);

            oClmHdr = new ColumnHeader(LanguageHandler.AllText.Labels.T_ArchivedBy);
            oClmHdr.Tag = typeof(ArchivesRecord).GetField("CreatedBy");
            oClmHdr.Width.Absolute = 115;
            moTree.Columns.Add(oClmHdr);

            // Alle Archiv-Daten Lade
            ReloadArchivesData();

            RenviVik.Logging.TraceLeaveMethods(this, string.Empty);
        }

        // Neuen, leeren Node Anlegen und mit den entsprechenden Zellen ausstatten
        private Node GetEmptyAdvArchiveNode()
        {
            // The three cells added here follow the node's own first cell, which shows the name.
            // Together they match the columns from SetupControls: Cells[1] description, Cells[2]
            // date, Cells[3] creator.
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);

            Node oRetVal = new Node();
            Cell oCell = new Cell();

            oCell.StyleNormal = new ElementStyle();
            oCell.StyleNormal.WordWrap = true;
            oRetVal.Cells.Add(oCell);

            oCell = new Cell();
            oCell.StyleNormal = new ElementStyle();
            oCell.StyleNormal.WordWrap = true;
            // The date cell shows values as day.month.year followed by hours:minutes in 24-hour
            // time.
            oCell.TextDisplayFormat = "dd.MM.yyyy HH:mm";
            oRetVal.Cells.Add(oCell);

            oCell = new Cell();
            oCell.StyleNormal = new ElementStyle();
            oCell.StyleNormal.WordWrap = true;
            oRetVal.Cells.Add(oCell);

            RenviVik.Logging.TraceLeaveMethods(this, string.Empty);
            return oRetVal;
        }

        /// <summary>
        /// Lädt Alle Datensätze neu.
        /// </summary>
        public void ReloadArchivesData()
        {
            // Rebuilds the whole tree from the database and then selects the root. Auto-refresh is
            // suspended for the duration, so a refresh cannot run on a half-built tree.
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);

            Cursor.Current = Cursors.WaitCursor;

            moFrmMain.SuspendAssessmentsAutoRefresh();

            // A fresh list is fetched on every call, because buildAdvTree removes entries from the
            // list it is given.
            List<ArchivesRecord> oAllArcs = GetAllRecords();
            buildAdvTree(oAllArcs);
            SelectRootNode();

            moFrmMain.ResumeAssessmentsAutoRefresh();

            Cursor.Current = Cursors.Default;

            RenviVik.Logging.TraceLeaveMethods(this, string.Empty);
        }

        /// <summary>
        /// Lädt Alle Datensätze neu und sucht den Datensatz.
        /// </summary>
        private void ReloadArchivesData(string psNodeText, Guid poParentGroupId)
        {
            // Same rebuild as the public overload, except that afterwards it selects the node with
            // the given text under the given parent group. CreateArchivesGroup uses this so that
            // the newly created group is selected.
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);

            Cursor.Current = Cursors.WaitCursor;

            moFrmMain.SuspendAssessmentsAutoRefresh();

            List<ArchivesRecord> oAllArcs = GetAllRecords();
            buildAdvTree(oAllArcs);
            SelectNode(psNodeText, poParentGroupId);

            moFrmMain.ResumeAssessmentsAutoRefresh();

            Cursor.Current = Cursors.Default;

            RenviVik.Logging.TraceLeaveMethods(this, string.Empty);
        }

        /// <summary>
        /// Does nothing for a null or empty text. Otherwise it searches the tree for a node with
        /// exactly that text whose parent matches poGroupID.
        /// </summary>
        protected  void SelectNode(string psNodeText, Guid poGroupID)
        {
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);

            if (!string.IsNullOrEmpty(psNodeText))
            {
                // The search starts at the root node. Each later call to FindNodeByText is given
                // the previous hit, so the loop moves on through further matches.
                Node oNode = moEventTree.Nodes[0];
                while (true)
                {
                    oNode = moEventTree.FindNodeByText(psNodeText, oNode);
                    if (oNode == null)
                    {
                        break;
                    }

                    // A hit counts only if its Text equals psNodeText exactly. Other hits fall
                    // through and the search continues.
                    if (oNode.Text == psNodeText)
                    {
                        // Top-level items hang under the root, whose Tag is null, so Guid.Empty is
                        // how callers ask for the top level. Example: groups named "A" exist at
                        // the top and under group G. Called with G's ID, the top-level "A" is
                        // skipped and the loop goes on to the "A" under G.
                        if (oNode.Parent.Tag == null && poGroupID == Guid.Empty)
                        {
                            break;
                        }
                        if (oNode.Parent.Tag != null && ((ArchivesRecord)oNode.Parent.Tag).ID == poGroupID)
                        {
                            break;
                        }
                    }
                }

                // oNode is null only when FindNodeByText ran out of matches; in that case the
                // selection is left as it is.
                if (oNode != null)
                {
                    oNode.EnsureVisible();
                    // eTreeAction.Code marks this selection as made by the program rather than by
                    // the user.
                    moEventTree.SelectNode(oNode, eTreeAction.Code);
                }
            }

            RenviVik.Logging.TraceLeaveMethods(this, string.Empty);
        }

        /// <summary>
        /// Baut einen Advanced Tree auf basierend auf eine Vorgegebene Liste mit Archivierungsdatensätzen
        /// </summary>
        /// <param name="poArcRL">Liste mit Archivierungsdatensätzen</param>
        protected override void buildAdvTree(List<ArchivesRecord> poArcRL)
        {
            // Nodes are cleared before BeginUpdate. Between BeginUpdate and EndUpdate the control
            // does not redraw, so it does not repaint once for each node added.
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);

            moTree.Nodes.Clear();
            moTree.BeginUpdate();

            // Den Root Punkt erstellen, wird immer benötigt
            Node oRootNode = GetEmptyAdvArchiveNode();
            // Every build creates the root, even from an empty list. Selecting the root and
            // dropping onto it both depend on it being there.
            oRootNode.Text = LanguageHandler.AllText.Labels.T_RootElement;
            oRootNode.ImageKey = "root";
            moTree.Nodes.Add(oRootNode);

            // Der Übersicht halber die orginal Liste nicht direkt bearbeiten
            foreach (ArchivesRecord oArR in poArcRL.ToList())
            {
                // Only records with no parent start a branch here. Deeper records are attached by
                // BuildAdvTreeRec. A record whose parent chain never reaches a top-level record
                // gets no node.
                if (oArR.Parent.Equals(Guid.Empty))
                {
                    // Neuen Node Anlegen
                    Node oNewNode = GetEmptyAdvArchiveNode();
                    SetNodeProperties(oNewNode, oArR);
                    oNewNode.Tag = oArR;

                    // In den Tree eintragen
                    oRootNode.Nodes.Add(oNewNode);

                    // Einträge direkt mit Daten befüllen
                    if (oArR.IsGroup)
                    {
                        // Groups and archives fill their cells differently.
                        // UpdateGroupNodeByRecord sets only the name and the description.
                        UpdateGroupNodeByRecord(oNewNode);
                    }
                    else
                    {
                        UpdateTreeNodeByRecord(oNewNode);
                    }

                    // Eintrag aus der UrlListe entfernen
                    poArcRL.Remove(oArR);

                    // Called for top-level archives too. For those it simply finds no records
                    // whose Parent matches their ID.
                    BuildAdvTreeRec(oNewNode, poArcRL);
                }
            }

            // Root expandieren
            moTree.Nodes[0].Expand();

            // Resume the Layout
            moTree.EndUpdate();

            RenviVik.Logging.TraceLeaveMethods(this, string.Empty);
        }

        /// <summary>
        /// Rekursive Funktion für BuildAdvTree
        /// </summary>
        private void BuildAdvTreeRec(Node poParentNode, List<ArchivesRecord> poArRL)
        {
            // For the given parent, scans the whole list for records whose Parent equals the
            // parent's ID. The work grows with list size times the number of nodes visited.
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);

            foreach (ArchivesRecord oArR in poArRL)
            {
                // The parent is always a record node, never the root, so its Tag is non-null here.
                if (((ArchivesRecord)poParentNode.Tag).ID.Equals(oArR.Parent))
                {
                    // Neuen Node Anlegen
                    Node oNewNode = GetEmptyAdvArchiveNode();
                    SetNodeProperties(oNewNode, oArR);
                    oNewNode.Tag = oArR;

                    // A group's children are attached by recursion before the group itself is
                    // added to poParentNode. Children appear in list order, not sorted.
                    if (oArR.IsGroup)
                    {
                        UpdateGroupNodeByRecord(oNewNode);

                        // Subelemente zum Anchängen?
                        BuildAdvTreeRec(oNewNode, poArRL);
                    }
                    else
                    {
                        UpdateTreeNodeByRecord(oNewNode);
                    }

                    // In den Tree eintragen
                    poParentNode.Nodes.Add(oNewNode);
                }
            }

            RenviVik.Logging.TraceLeaveMethods(this, string.Empty);
        }

        /// <summary>
        /// Sets the icon key and hover text from IsGroup, and puts the description as a tooltip on
        /// the description cell in both cases.
        /// </summary>
        private void SetNodeProperties(Node poNode, ArchivesRecord poArcR)
        {
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);

            if (poArcR.IsGroup)
            {
                poNode.ImageKey = "archive_group";
                poNode.Tooltip = LanguageHandler.AllText.Labels.T_Group;
                poNode.Cells[1].Tooltip = poArcR.Description;
            }
            else
            {
                poNode.ImageKey = "archive";
                poNode.Tooltip = LanguageHandler.AllText.Labels.T_Assessment;
                poNode.Cells[1].Tooltip = poArcR.Description;
            }

            RenviVik.Logging.TraceLeaveMethods(this, string.Empty);
        }

        /// <summary>
        /// Leaves the date and creator cells empty for groups. Nothing happens if the node or its
        /// Tag is null.
        /// </summary>
        private void UpdateGroupNodeByRecord(Node poAdvNode)
        {
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);

            if (poAdvNode != null && poAdvNode.Tag != null)
            {
                ArchivesRecord oArcR = (ArchivesRecord)poAdvNode.Tag;
                poAdvNode.Cells[0].Text = oArcR.Name;
                poAdvNode.Cells[1].Text = oArcR.Description;
            }

            RenviVik.Logging.TraceLeaveMethods(this, string.Empty);

        }

        /// <summary>
        /// Returns the engine's full list straight away, with no filtering or ordering applied
        /// here.
        /// </summary>
        protected override List<ArchivesRecord> GetAllRecords()
        {
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);
            return moAMEngine.DAOReadAllArchives();
        }

        /// <summary>
        /// Works out the parent for a new group from the selection, shows the create dialog,
        /// creates the group and then reloads with the new group selected.
        /// </summary>
        public void CreateArchivesGroup()
        {
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);

            // Ausgangspunkt für die gesamte Funktion
            Guid oGroupId = Guid.Empty;
            // When nothing usable is selected and GetActiveRecord returns null, oGroupId stays
            // Guid.Empty and the new group goes to the top level.
            ArchivesRecord oParAR = GetActiveRecord();

            if (oParAR != null)
            {
                // If a group is selected, the new group goes inside it.
                if (oParAR.IsGroup)
                {
                    oGroupId = oParAR.ID;
                }
                else
                {
                    // If an archive is selected, its parent group is used. For an archive at the
                    // top level the parent is the root with a null Tag, so oGroupId stays Empty
                    // and oParAR is still the archive itself.
                    if(moEventTree.SelectedNode.Parent.Tag != null)
                    {
                        oParAR = (ArchivesRecord)moEventTree.SelectedNode.Parent.Tag;
                        oGroupId = oParAR.ID;
                    }
                }

                // Checked before opening the dialog, so the user does not fill in a form for a
                // target that is already gone.
                if (IsArchivesGroupDeleted(oParAR) == true)
                {
                    return;
                }
            }

            frmArchiveGroupCUDialog oForm = new frmArchiveGroupCUDialog();
            oForm.IdParentGroup = oGroupId;
            oForm.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;

            // Also für den neuen Gruppennamen die bereits vorhandenen Gruppen holen
            List<string> oGrpNamesL = new List<string>();
            // Names of every record are collected, groups and archives at all levels, not just
            // siblings under the chosen parent.
            foreach (ArchivesRecord oArR in GetAllRecords())
            {
                oGrpNamesL.Add(oArR.Name);
            }
            // The number worked out from the existing names and the default group name is handed
            // to the dialog's create call below.
            int iNextFileNumber = AMEngine.Helper.StringFunctions.GetNextFileNumber(oGrpNamesL, LanguageHandler.AllText.Specials.T_NewGroupDefaultName, true);

            if (oForm.ShowDialogCreate(moAMEngine, iNextFileNumber, moFrmMain) == DialogResult.OK)
            {
                if (oParAR != null)
                {
                    // Checked again because the record can be deleted while the modal dialog is
                    // open.
                    if (IsArchivesGroupDeleted(oParAR) == true)
                    {
                        // MessageBox wurde schon abgezeigt
                        return;
                    }
                }

                // The user pressed Okay, create the archive group
                Cursor.Current = Cursors.WaitCursor;
                // The same oGroupId is used for creating the group and for the reload below, so
                // the new node is looked up under the parent it was actually created in.
                moAMEngine.CreateArchivesGroup(oForm.ArchiveOrGroupName, oForm.ArchiveOrGroupDescription, oGroupId);

                // The List of groups has now changed, so we need to reload it
                ReloadArchivesData(oForm.ArchiveOrGroupName, oGroupId);
            }

            // Reached on cancel as well, so the cursor is reset on every path that gets this far.
            Cursor.Current = Cursors.Default;

            RenviVik.Logging.TraceLeaveMethods(this, string.Empty);
        }

        /// <summary>
        /// Acts only on a selected node that holds a group record. Archives and the root are left
        /// alone.
        /// </summary>
        public void DeleteSelectedGroup()
        {
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);

            Node oNode = moEventTree.SelectedNode;

            if (oNode.Tag != null)
            {
                ArchivesRecord oRecord = (ArchivesRecord)oNode.Tag;

                if (oRecord.IsGroup)
                {
                    // We're also going to delete all the descendants of this archive group
                    string msg = string.Format(LanguageHandler.AllText.Messages.Questions.T1_DeleteSelectedGroupYN, oRecord.Name);

                    // 'Question
                    if (moFrmMain.YesNoMsg(moFrmMain, msg) == DialogResult.Yes)
                    {
                        // The user pressed 'Yes' to confirm the deletion of the group, go
                        Cursor.Current = Cursors.WaitCursor;

                        // The group is deleted in the database first. Then only its node is
                        // removed from the tree, without a full reload, and the child nodes go
                        // with it.
                        moAMEngine.DAODeleteArchives(new List<ArchivesRecord>() { oRecord });

                        oNode.Parent.Nodes.Remove(oNode);

                        Cursor.Current = Cursors.Default;
                    }
                }
            }

            RenviVik.Logging.TraceLeaveMethods(this, string.Empty);
        }

        /// <summary>
        /// Open a dialog to edit the archive or group name and description
        /// </summary>
        public void EditArchiveOrGroup()
        {
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);
            
            // No selection and the root (null Tag) both skip the whole method.
            if(moEventTree.SelectedNode != null && moEventTree.SelectedNode.Tag != null)
            {
                moFrmMain.SuspendAssessmentsAutoRefresh();
                
                // Load the record from the database, so user sees the most recent values.
                ArchivesRecord oArcR = (ArchivesRecord)moEventTree.SelectedNode.Tag;

                // The record in the Tag may be out of date, so this first makes sure it still
                // exists.
                if (IsArchivesGroupDeleted(oArcR) == true)
                {
                    // MessageBox wurde schon abgezeigt
                    return;
                }

                // Re-read so the dialog starts from the current database values, not from what was
                // loaded when the tree was built.
                oArcR = moAMEngine.DAOReadArchive(oArcR.ID);

                // Update the Node.Tag with fresh values from the database.
                moEventTree.SelectedNode.Tag = oArcR;

                // Groups and archives are edited in different dialog types, but both are
                // pre-filled the same way and save the same way.
                if (oArcR.IsGroup)
                {
                    frmArchiveGroupCUDialog oForm = new frmArchiveGroupCUDialog();
                    oForm.IdArchivesRecord = oArcR.ID;
                    oForm.ArchiveOrGroupName = oArcR.Name;
                    oForm.ArchiveOrGroupDescription = oArcR.Description;
                    oForm.StartPosition = FormStartPosition.CenterParent;
                    oForm.IdParentGroup = oArcR.Parent;

                    if (oForm.ShowDialogEdit(moAMEngine, moFrmMain) == DialogResult.OK)
                    {
                        Cursor.Current = Cursors.WaitCursor;

                        oArcR.Name = oForm.ArchiveOrGroupName;
                        oArcR.Description = oForm.ArchiveOrGroupDescription;
                        // DAOUpdateArchives takes a list, so the single record is wrapped in a
                        // one-element list.
                        moAMEngine.DAOUpdateArchives(new List<ArchivesRecord>(new ArchivesRecord[] { oArcR }));

                        // Replace the Node.Tag with updated values.
                        moEventTree.SelectedNode.Tag = oArcR;

                    }
                }
                else
                {
                    frmArchiveCUDialog oForm = new frmArchiveCUDialog();
                    oForm.IdArchivesRecord = oArcR.ID;
                    oForm.ArchiveOrGroupName = oArcR.Name;
                    oForm.ArchiveOrGroupDescription = oArcR.Description;
                    oForm.StartPosition = FormStartPosition.CenterParent;
                    oForm.IdParentGroup = oArcR.Parent;

                    if (oForm.ShowDialogEdit(moAMEngine, moFrmMain)== DialogResult.OK)
                    {
                        if (IsArchivesGroupDeleted(oArcR) == true)
                        {
                            // MessageBox wurde schon abgezeigt
                            return;
                        }

                        Cursor.Current = Cursors.WaitCursor;

                        oArcR.Name = oForm.ArchiveOrGroupName;
                        oArcR.Description = oForm.ArchiveOrGroupDescription;
                        moAMEngine.DAOUpdateArchives(new List<ArchivesRecord>(new ArchivesRecord[] { oArcR }));

                        // Replace the Node.Tag with updated values.
                        moEventTree.SelectedNode.Tag = oArcR;
                    }
                }

                // Update the text display of the item
                RefreshSelectedTreeNode();

                Cursor.Current = Cursors.Default;

                moFrmMain.ResumeAssessmentsAutoRefresh();
            }

            RenviVik.Logging.TraceLeaveMethods(this, string.Empty);
        }

        #region Ereignisse

        #region moEventTree

        /// <summary>
        /// The setter always detaches the four handlers from the old tree before attaching them to
        /// the new one. Reassigning the same tree therefore leaves exactly one subscription of
        /// each, and a replaced tree stops calling these handlers.
        /// </summary>
        private AdvTree moEventTree
        {
            get { return this._moEventTree; }
            set
            {
                // "Backend" Ereignisderegistrierung verwenden ("Pre-Hooking")
                if (this._moEventTree != null)
                {
                    this._moEventTree.MouseDoubleClick -= this.moEventTree_MouseDoubleClick;
                    this._moEventTree.NodeDragFeedback -= this.moEventTree_NodeDragFeedback;
                    this._moEventTree.BeforeNodeDrop -= this.moEventTree_BeforeNodeDrop;
                    this._moEventTree.AfterNodeDrop -= this.moEventTree_AfterNodeDrop;
                }

                this._moEventTree = value;

                // "Backend" Ereignisregistrierung verwenden ("Post-Hooking")
                if (this._moEventTree != null)
                {
                    this._moEventTree.MouseDoubleClick += this.moEventTree_MouseDoubleClick;
                    this._moEventTree.NodeDragFeedback += this.moEventTree_NodeDragFeedback;
                    this._moEventTree.BeforeNodeDrop += this.moEventTree_BeforeNodeDrop;
                    this._moEventTree.AfterNodeDrop += this.moEventTree_AfterNodeDrop;
                }
            }
        }

        /// <summary>
        /// Any double-click on the tree opens the editor for whatever node is currently selected.
        /// </summary>
        private void moEventTree_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);

            try
            {
                moFrmMain.SuspendAssessmentsAutoRefresh();
                
                EditArchiveOrGroup();
            }
            catch (Exception ex)
            {
                // A message starting with "INF_" in any letter case is treated as information. It
                // is logged at Info level with the four-character prefix removed ("INF_abc" is
                // logged as "abc") and shown in a dialog with the full message. Any other
                // exception is logged as an error and passed to HandleException.
                if(ex.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    this.moLogger.Info("advArchivesTree_MouseDoubleClick: {0}", ex.Message.Substring(4));

                    moFrmMain.ErrorMsgDialog(moFrmMain, ex.Message);
                }
                else
                {
                    this.moLogger.Error("advArchivesTree_MouseDoubleClick: {0}", ex);

                    this.moFrmMain.HandleException(this.moFrmMain, ex);
                }
            }
            finally
            {
                // Stop 'Busy' presentation
                Cursor.Current = Cursors.Default;

                // Runs even if the edit threw, so the suspend at the start of the handler is
                // always matched by a resume.
                moFrmMain.ResumeAssessmentsAutoRefresh();
            }

            RenviVik.Logging.TraceLeaveMethods(this, string.Empty);
        }
        
        /// <summary>
        /// Accept archives and move them under other tree nodes. Accept Groups and move them under other Groups (no nodes)
        /// </summary>
        /// <param name="sender">ArchiveController</param>
        /// <param name="e">Event args</param>
        private void moEventTree_NodeDragFeedback(object sender, TreeDragFeedbackEventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);

            try
            {
                // Starts at None, so any target not accepted below refuses the drop.
                e.Effect = DragDropEffects.None;

                // On which object we have dropped the tree node?
                if (e.ParentNode != null)
                {
                    // A null Tag means the root. Archives are always accepted there; groups are
                    // accepted only if no sibling group at the top level (Guid.Empty) already has
                    // that name.
                    if (e.ParentNode.Tag == null)
                    {
                        // Drop whether Groups or no Group to the Root node allowed.
                        // check for duplicate group name
                        foreach (Node oTNode in ((MultiNodeTreeDragFeedbackEventArgs)e).DragNodes)
                        {
                            ArchivesRecord oATNode = (ArchivesRecord)oTNode.Tag;

                            if (oATNode.IsGroup)
                            {
                                // Trailing whitespace is trimmed from the name before the
                                // duplicate check. The effect set by the last dragged node wins,
                                // unless a duplicate has already forced None and ended the loop.
                                int nCount = moAMEngine.GetArchivesGroupTreeSibling(oATNode.Name.TrimEnd(), Guid.Empty);

                                if (nCount == 0)
                                {
                                    e.Effect = DragDropEffects.Move;
                                }
                                else // duplicate at same group level
                                {
                                    e.Effect = DragDropEffects.None;
                                    break;
                                }
                            }
                            else
                            {
                                e.Effect = DragDropEffects.Move;
                            }
                        }
                    }
                    else
                    {
                        // A target holding an archive that is not a group leaves the effect at
                        // None, so nothing can be dropped onto an archive.
                        if (e.ParentNode.Tag.GetType() == typeof(ArchivesRecord))
                        {
                            ArchivesRecord oAr = (ArchivesRecord)e.ParentNode.Tag;

                            if (oAr.IsGroup)
                            {
                                // Without group, go in every group
                                foreach (Node oTNode in ((MultiNodeTreeDragFeedbackEventArgs)e).DragNodes)
                                {
                                    ArchivesRecord oATNode = (ArchivesRecord)oTNode.Tag;

                                    if (oATNode.IsGroup)
                                    {
                                        // The same duplicate-name rule as at the root, checked
                                        // among the children of the target group.
                                        int nCount = moAMEngine.GetArchivesGroupTreeSibling(oATNode.Name.TrimEnd(), oAr.ID);

                                        if (nCount == 0)
                                        {
                                            e.Effect = DragDropEffects.Move;
                                        }
                                        else // duplicate at same group level
                                        {
                                            e.Effect = DragDropEffects.None;
                                            break;
                                        }
                                    }
                                    else
                                    {
                                        e.Effect = DragDropEffects.Move;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                this.moLogger.Error("advArchivesTree_NodeDragFeedback: {0}", ex);

                this.moFrmMain.HandleException(this.moFrmMain, ex);
            }

            RenviVik.Logging.TraceLeaveMethods(this, string.Empty);
        }

        private void moEventTree_BeforeNodeDrop(object sender, TreeDragDropEventArgs e)
        {
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);

            try
            {
                // Only drops not flagged as eTreeAction.Code are checked. Moves the code makes
                // itself with Code are left alone.
                if (e.Action != eTreeAction.Code)
                {
                    // In datenbank prüfen ob der Ziel-Datensatz vorhanden ist
                    Boolean bRecordExists = e.NewParentNode.Tag == null || moAMEngine.DAOReadArchive(((ArchivesRecord)e.NewParentNode.Tag).ID) != null;

                    if (!bRecordExists)
                    {
                        // The two line breaks are inserted into the message text through its
                        // format placeholder.
                        string sMsg = string.Format(LanguageHandler.AllText.Messages.Informations.T1_DragDropTargetElementIsDeleted, System.Environment.NewLine + System.Environment.NewLine);

                        // Die Messagebox soll immer vorher kommen, also invoken nicht begin/end
                        moFrmMain.InfoMsgDialog(moFrmMain, sMsg);

                        // Datenänderung stoppen
                        e.Cancel = true;
                    }
                }
            }
            catch (Exception ex)
            {
                this.moLogger.Error("advArchiveTree_BeforeNodeDrop: {0}", ex);

                this.moFrmMain.HandleException(this.moFrmMain, ex);
            }
        }

        /// <summary>
        /// AdvArchivesTree_AfterNodeDrop
        /// Die neue Elterngruppe der verschobenen Datensätze in der Datenbank speichern und die Knoten sortiert einfügen
        /// </summary>
        /// <param name="sender">advArchiveTree</param>
        /// <param name="e">EventArgs</param>
        private void moEventTree_AfterNodeDrop(object sender, TreeDragDropEventArgs e)
        {
            // Saves the new parent of each dropped record, then moves the dropped nodes to sorted
            // positions under the new parent: groups first, then archives, each sorted by name
            // ignoring case.
            RenviVik.Logging.TraceEnterMethods(this, string.Empty);

            try
            {
                if (e.Action != eTreeAction.Code)
                {
                    List<ArchivesRecord> oArL = new List<ArchivesRecord>();

                    foreach (Node nd in e.Nodes)
                    {
                        ArchivesRecord oAr = (ArchivesRecord)nd.Tag;

                        // Check if the group we're trying to move was deleted. If so, we're done
                        if (this.IsArchivesGroupDeleted(oAr, false, false) == false)
                        {
                            // Reload record from database
                            oAr = moAMEngine.DAOReadArchive(oAr.ID);
                            // The Tag gets the fresh copy, so later code sees the saved parent.
                            nd.Tag = oAr;

                            if (null == e.NewParentNode.Tag)
                            {
                                // Dropping on the root sets the parent to Guid.Empty, which is the
                                // same top-level marker that buildAdvTree looks for.
                                oAr.Parent = Guid.Empty;
                            }
                            else
                            {
                                oAr.Parent = ((ArchivesRecord)e.NewParentNode.Tag).ID;
                            }

                            // Liste mit den Records erstellen
                            oArL.Add(oAr);
                        }
                    }

                    //  Datensätze in die Datenbank schreiben
                    moAMEngine.DAOUpdateArchives(oArL);

                    // Aktuellen Node in den Tree einpflegen
                    foreach (Node nd in e.Nodes)
                    {
                        // The control has already placed the dropped nodes under the new parent.
                        // They are taken out here so that each one can be put back at its sorted
                        // position.
                        e.NewParentNode.Nodes.Remove(nd);
                    }

                    // The index is reset per node, so each dropped node gets its own sorted
                    // position.
                    Int32 i = 0;
                    foreach (Node oNdM in e.Nodes)
                    {
                        // Example: the parent holds groups "a" and "c" and archives "b" and "d".
                        // Dropping group "b" passes "a" (i=1) and stops at "c", so it goes in at
                        // index 1. Dropping archive "c" skips both groups (i=2), passes "b" (i=3)
                        // and stops at "d", so it goes in at index 3.
                        i = 0;
                        foreach (Node oNdS in e.NewParentNode.Nodes)
                        {
                            if (((ArchivesRecord)oNdM.Tag).IsGroup)
                            {
                                if (((ArchivesRecord)oNdS.Tag).IsGroup)
                                {
                                    if (oNdM.Text.ToLower().CompareTo(oNdS.Text.ToLower()) > 0)
                                    {
                                        i = i + 1;
                                        continue;
                                    }
                                    else
                                    {
                                        break;
                                    }
                                }
                                else
                                {
                                    break;
                                }
                            }
                            else
                            {
                                if (((ArchivesRecord)oNdS.Tag).IsGroup)
                                {
                                    i = i + 1;
                                    continue;
                                }
                                else
                                {
                                    if (oNdM.Text.ToLower().CompareTo(oNdS.Text.ToLower()) > 0)
                                    {
                                        i = i + 1;
                                        continue;
                                    }
                                    else
                                    {
                                        break;
                                    }
                                }
                            }
                        }

                        // i can reach at most Count, meaning every existing child comes before the
                        // dropped node; then the node is appended instead of inserted.
                        if (i > e.NewParentNode.Nodes.Count - 1)
                        {
                            e.NewParentNode.Nodes.Add(oNdM, DevComponents.AdvTree.eTreeAction.Code);
                        }
                        else
                        {
                            e.NewParentNode.Nodes.Insert(i, oNdM, DevComponents.AdvTree.eTreeAction.Code);
                        }
                    }
                    // The node the user dragged is selected again after the reordering, again
                    // flagged as a programmatic action.
                    moEventTree.SelectNode(e.Node, eTreeAction.Code);
                }
            }
            catch (Exception ex)
            {
                this.moLogger.Error("advArchviveTree_AfterNodeDrop: {0}", ex);

                this.moFrmMain.HandleException(this.moFrmMain, ex);
            }
        }
        #endregion
        #endregion
    }
}
