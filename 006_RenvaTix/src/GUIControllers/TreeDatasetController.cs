namespace RenvaTix.GUIControllers
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using MiveDor;
    using System.IO;
    using System.Xml.Serialization;
    using System.Windows.Forms;
    using ServiceInterchanger.Interchangers.Net.Complex;
    using auditDAO.Records;
    using RenvaTix.GUI.ModalForms;
    using RenvaTix.GUI;
    using RenviVik;
    using DevComponents.AdvTree;

    /// <summary>
    /// Binds the generic record tree controller to DatasetsRecord; moTree, moAMEngine, moFrmMain
    /// and helpers such as GetActiveRecord, SelectRootNode, UpdateTreeNodeByRecord and
    /// RefreshSelectedTreeNode come from the base class chain and are used here without being
    /// defined here.
    /// </summary>
    public class TreeDatasetController : TreeRecordController<DatasetsRecord>
    {
        /// <summary>
        /// Backing field for moEventTree; it holds the same tree instance the constructor hands to
        /// the base class, and every event handler and selection lookup in this class goes through
        /// it.
        /// </summary>
        private DevComponents.AdvTree.AdvTree _moEventTree;
        /// <summary>
        /// Setting this property moves the four event subscriptions from the old tree to the new
        /// one. Detaching first means a replaced tree no longer calls into this controller, and
        /// setting the same tree twice still leaves each handler attached only once.
        /// </summary>
        private DevComponents.AdvTree.AdvTree moEventTree
        {
            get
            {
                return _moEventTree;
            }
            set
            {
                /// ggf. Ereignishandler zuordnen
                if (_moEventTree != null)
                {
                    _moEventTree.MouseDoubleClick -= moEventTree_MouseDoubleClick;
                    _moEventTree.NodeDragFeedback -= moEventTree_NodeDragFeedback;
                    _moEventTree.BeforeNodeDrop -= moEventTree_BeforeNodeDrop;
                    _moEventTree.AfterNodeDrop -= moEventTree_AfterNodeDrop;
                }

                _moEventTree = value;

                if (_moEventTree != null)
                {
                    _moEventTree.MouseDoubleClick += moEventTree_MouseDoubleClick;
                    _moEventTree.NodeDragFeedback += moEventTree_NodeDragFeedback;
                    _moEventTree.BeforeNodeDrop += moEventTree_BeforeNodeDrop;
                    _moEventTree.AfterNodeDrop += moEventTree_AfterNodeDrop;
                }

            }
        }

        /// <summary>
        /// One NLog logger named after this class, created per controller instance; the override
        /// below hands it to the base class so log entries from both layers appear under this
        /// class's name.
        /// </summary>
        private readonly NLog.Logger _Logger = NLog.LogManager.GetCurrentClassLogger();
        protected override NLog.Logger moLogger
        {
            get
            {
                return _Logger;
            }
        }

        /// <summary>
        /// Folder the install-file dialog opens in. The constructor loads it from the
        /// 'DatasetsFolder' dynamic setting, and InstallDatasetFromFile replaces it, together with
        /// the stored setting, with the folder of each file the user confirms.
        /// </summary>
        private String msDatasetsFolder = "";

        #region Constructors
        /// <summary>
        /// The same AdvTree goes to the base constructor and to moEventTree, so the base class and
        /// the handlers here work on one control.
        /// </summary>
        public TreeDatasetController(AMEngine.Engine poAMEngine, DevComponents.AdvTree.AdvTree poAdvTree, frmMain poFrmMain)
            : base(poAMEngine, poAdvTree, poFrmMain)
        {
            Logging.TraceEnterMethods(this, "");
            // Assigning through the property, not the field, is what subscribes the double-click
            // and drag-drop handlers.
            this.moEventTree = poAdvTree;

            // Restores the starting folder for file installs, passing the resolved application
            // download directory as the second argument of RestoreStringValue.
            msDatasetsFolder = moAMEngine.AppHandler.DynamicSettings.RestoreStringValue("DatasetsFolder", moAMEngine.AppHandler.SystemSettings.ResolvedApplicationDownloadDir);
            Logging.TraceLeaveMethods(this, "");
        }
        #endregion

        #region Tree functions
        /// <summary>
        /// Walks the tree depth first from poNode and calls EnsureVisible on every group node,
        /// which opens the parents above it so the group itself can be seen. The root passes the
        /// Tag check untouched because its Tag is null, but its children are still visited, so
        /// calling this on the root reaches every group in the tree.
        /// </summary>
        protected override void ExpandAllGroupNodes(DevComponents.AdvTree.Node poNode)
        {
            Logging.TraceEnterMethods(this, "");
            if (poNode.Tag != null && ((DatasetsRecord)poNode.Tag).IsGroup)
            {
                poNode.EnsureVisible();
            }
            foreach (DevComponents.AdvTree.Node childNode in poNode.Nodes)
            {
                ExpandAllGroupNodes(childNode);
            }
            Logging.TraceLeaveMethods(this, "");
        }
        /// <summary>
        /// Sets the icon list and adds five columns: Name, Description, Elements, ModifyDate and
        /// CreateDate. The node's own text fills the first, and the four extra cells from
        /// GetEmptyAdvDatasetNode line up with the rest, which is why SetNodeProperties puts the
        /// description tooltip on Cells[1] and groups blank Cells[2]. Each column's Tag is the
        /// public DatasetsRecord field of that name found through reflection; GetField returns null
        /// when no public field has that name.
        /// </summary>
        protected override void SetupControls()
        {
            Logging.TraceEnterMethods(this, "");
            // The image keys set by SetNodeProperties and buildAdvTree, such as 'root' and
            // 'dataset_group', are looked up in this image list.
            moTree.ImageList = moAMEngine.AppHandler.IconHandler.ImageList();

            DevComponents.AdvTree.ColumnHeader col = new DevComponents.AdvTree.ColumnHeader(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Name);
            col.Tag = typeof(DatasetsRecord).GetField("Name");
            // Widths are absolute: 250 for the name, 300 for the description, 35 for the element
            // count and 115 for each date column.
            col.Width.Absolute = 250;
            this.moTree.Columns.Add(col);

            col = new DevComponents.AdvTree.ColumnHeader(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Description);
            col.Tag = typeof(DatasetsRecord).GetField("Description");
            col.Width.Absolute = 300;
            this.moTree.Columns.Add(col);

            col = new DevComponents.AdvTree.ColumnHeader(PritaNex.Handler.LanguageHandler.AllText.Labels.T_Elements);
            col.Tag = typeof(DatasetsRecord).GetField("ElementCount");
            col.Width.Absolute = 35;
            this.moTree.Columns.Add(col);

            col = new DevComponents.AdvTree.ColumnHeader(PritaNex.Handler.LanguageHandler.AllText.Labels.T_ModifyDate);
            col.Tag = typeof(DatasetsRecord).GetField("ModifyDate");
            col.Width.Absolute = 115;
            this.moTree.Columns.Add(col);

            col = new DevComponents.AdvTree.ColumnHeader(PritaNex.Handler.LanguageHandler.AllText.Labels.T_CreateDate);
            col.Tag = typeof(DatasetsRecord).GetField("CreateDate");
            col.Width.Absolute = 115;
            this.moTree.Columns.Add(col);

            // Filling the tree only here, after the columns are added, means the first build
            // already has a column for every cell.
            this.ReloadDatasetsData();
            Logging.TraceLeaveMethods(this, "");
        }
        /// <summary>
        /// Creates a node with four extra cells besides the node's own text cell, matching the four
        /// columns after Name. Each cell gets its own ElementStyle with word wrap on, so a later
        /// change to one cell's style does not touch the others.
        /// </summary>
        private Node GetEmptyAdvDatasetNode()
        {
            Logging.TraceEnterMethods(this, "");
            Node RNode = new Node();

            Cell Cel = new Cell();
            Cel.StyleNormal = new DevComponents.DotNetBar.ElementStyle();
            Cel.StyleNormal.WordWrap = true;
            RNode.Cells.Add(Cel);

            Cel = new Cell();
            Cel.StyleNormal = new DevComponents.DotNetBar.ElementStyle();
            Cel.StyleNormal.WordWrap = true;
            RNode.Cells.Add(Cel);

            Cel = new Cell();
            Cel.StyleNormal = new DevComponents.DotNetBar.ElementStyle();
            Cel.StyleNormal.WordWrap = true;
            RNode.Cells.Add(Cel);

            Cel = new Cell();
            Cel.StyleNormal = new DevComponents.DotNetBar.ElementStyle();
            Cel.StyleNormal.WordWrap = true;
            RNode.Cells.Add(Cel);

            Logging.TraceLeaveMethods(this, "");
            return RNode;
        }
        /// <summary>
        /// Rebuilds the tree from a fresh read of all records and then selects the root node.
        /// Assessment auto-refresh on the main form is suspended for the rebuild and resumed
        /// afterwards, with the wait cursor shown meanwhile; IsDatasetDeleted and SetupControls use
        /// this overload, so after either of them the selection is back on the root.
        /// </summary>
        public void ReloadDatasetsData()
        {
            Logging.TraceEnterMethods(this, "");
            Cursor.Current = Cursors.WaitCursor;
            moFrmMain.SuspendAssessmentsAutoRefresh();
            buildAdvTree(this.GetAllRecords());
            SelectRootNode();
            moFrmMain.ResumeAssessmentsAutoRefresh();
            Cursor.Current = Cursors.Default;
            Logging.TraceLeaveMethods(this, "");
        }
        /// <summary>
        /// Same rebuild as the overload above, but afterwards selects the node whose text, parent
        /// group and content type match the arguments instead of the root; CreateDatasetGroup uses
        /// it to land on the group it just made. If SelectNode finds no match, the selection is
        /// left as the rebuild left it.
        /// </summary>
        public void ReloadDatasetsData(String psNodeText, Guid poParentGroupId, BaseInterchangerComplex.DatasetContentType peDSType)
        {
            Logging.TraceEnterMethods(this, "");
            Cursor.Current = Cursors.WaitCursor;
            moFrmMain.SuspendAssessmentsAutoRefresh();
            buildAdvTree(this.GetAllRecords());
            SelectNode(psNodeText, poParentGroupId, peDSType);
            moFrmMain.ResumeAssessmentsAutoRefresh();
            Cursor.Current = Cursors.Default;
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Searches the tree for the node with text psNT that sits directly under the group with ID
        /// poGroupID, or under the root when poGroupID is Guid.Empty, and whose record Type equals
        /// peDSType as an integer, then scrolls to it and selects it. A null or empty name does
        /// nothing. Example: with a dataset 'Q1' under the root and another 'Q1' of the same type
        /// under group G, passing G's ID skips the root one and selects the one under G.
        /// </summary>
        protected void SelectNode(String psNT, Guid poGroupID, BaseInterchangerComplex.DatasetContentType peDSType)
        {
            Logging.TraceEnterMethods(this, "");
            if (!String.IsNullOrEmpty(psNT))
            {
                // The search starts at the root node, index 0, which buildAdvTree always places
                // first.
                Node RN = moEventTree.Nodes[0];
                // Each FindNodeByText call is given the previous hit as its start node, so the
                // loop steps through nodes carrying this text; it ends with RN null when the
                // search returns nothing, or with RN on the first node passing all three checks.
                while (true)
                {
                    RN = moEventTree.FindNodeByText(psNT, RN, false);
                    if (RN == null)
                    {
                        break;
                    }
                    // Keeps only nodes whose text is exactly psNT by ordinal string equality; any
                    // other hit is passed over and the search goes on.
                    if ((RN.Text ?? "") == (psNT ?? ""))
                    {
                        // Parent check: a root-level node has the root as parent, whose Tag is
                        // null, and matches only Guid.Empty; any other node matches when its
                        // parent's record ID equals poGroupID.
                        if (((RN.Parent.Tag == null) && (poGroupID == Guid.Empty)) || ((RN.Parent.Tag != null) && (((DatasetsRecord)RN.Parent.Tag).ID == poGroupID)))
                        {
                            // The record's Type is compared with the enum cast to int.
                            // CreateDatasetGroup passes default(DatasetContentType), which is 0,
                            // so a newly created group is found only when its record carries Type
                            // 0.
                            if (RN.Tag != null && ((DatasetsRecord)RN.Tag).Type == (int)peDSType)
                            {
                                break;
                            }
                        }
                    }
                }
                // EnsureVisible opens the parents above the hit before it is selected, and the
                // selection is marked with eTreeAction.Code as done by code rather than by the
                // user.
                if (RN != null)
                {
                    RN.EnsureVisible();
                    moEventTree.SelectNode(RN, eTreeAction.Code);
                }
            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Clears the tree and rebuilds it from poASRL: a root node with no Tag and the 'root'
        /// image, every record whose Parent is Guid.Empty directly under it, and their descendants
        /// through BuildAdvTreeRec. The list passed in is changed, since each top-level record is
        /// removed from it once placed, so callers hand in a fresh GetAllRecords result every time.
        /// Records whose Parent chain never reaches a placed node do not appear.
        /// </summary>
        protected override void buildAdvTree(List<DatasetsRecord> poASRL)
        {
            Logging.TraceEnterMethods(this, "");
            moTree.Nodes.Clear();
            // Node additions between BeginUpdate and EndUpdate are batched so the control redraws
            // once at the end rather than per node.
            this.moTree.BeginUpdate();

            Node RootTN = GetEmptyAdvDatasetNode();
            RootTN.Text = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement;
            RootTN.ImageKey = "root";

            this.moTree.Nodes.Add(RootTN);

            // Iterates over a copy because Remove below changes poASRL, and changing a List<T>
            // while a foreach walks that same list throws InvalidOperationException.
            foreach (DatasetsRecord Record in poASRL.ToList<DatasetsRecord>())
            {
                if (Record.Parent.Equals(Guid.Empty))
                {
                    Node Node = GetEmptyAdvDatasetNode();
                    // Image and tooltips are set first, then the Tag, so the record is already in
                    // the node when UpdateTreeNodeByRecord runs on it.
                    SetNodeProperties(Node, Record);
                    Node.Tag = Record;

                    RootTN.Nodes.Add(Node);
                    this.UpdateTreeNodeByRecord(Node);
                    // Groups get the 'dataset_group' image from SetNodeProperties; their
                    // element-count cell is cleared after UpdateTreeNodeByRecord, so whatever that
                    // call puts in Cells[2] of a group does not remain.
                    if (Node.ImageKey == "dataset_group")
                        Node.Cells[2].Text = "";

                    // Dropping the placed top-level record shortens the list the recursive pass
                    // scans; BuildAdvTreeRec itself never removes anything. Every top-level record
                    // gets that pass, whether it is a group or not.
                    poASRL.Remove(Record);
                    BuildAdvTreeRec(Node, poASRL);
                }

            }
            // Only the root is expanded here; deeper groups stay collapsed until the user or
            // ExpandAllGroupNodes opens them.
            this.moTree.Nodes[0].Expand();
            this.moTree.EndUpdate();

            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Adds under poParentNode every record in poASRL whose Parent equals the ID of the record
        /// in the parent node's Tag, recursing into each child that is a group. Each call scans the
        /// whole list, so the cost grows with the number of groups times the number of records.
        /// Example: group G with ID A, dataset D and group H with Parent A, and dataset E with
        /// Parent H give G &gt; D and G &gt; H &gt; E.
        /// </summary>
        private void BuildAdvTreeRec(Node poParentNode, List<DatasetsRecord> poASRL)
        {
            Logging.TraceEnterMethods(this, "");
            foreach (DatasetsRecord Record in poASRL)
            {
                // poParentNode always carries a DatasetsRecord here, since buildAdvTree passes its
                // top-level nodes and this method passes its own children, never the root.
                if (((DatasetsRecord)poParentNode.Tag).ID.Equals(Record.Parent))
                {
                    Node node = GetEmptyAdvDatasetNode();
                    SetNodeProperties(node, Record);
                    node.Tag = Record;
                    this.UpdateTreeNodeByRecord(node);

                    if (node.ImageKey == "dataset_group")
                        node.Cells[2].Text = "";

                    // Below the top level only groups are searched for children, so a record whose
                    // Parent is a dataset deeper in the tree is never placed.
                    if (Record.IsGroup)
                    {
                        // The subtree is filled while the new node is still detached, and the
                        // finished node is attached to its parent afterwards; children of one
                        // parent appear in list order.
                        BuildAdvTreeRec(node, poASRL);
                    }
                    poParentNode.Nodes.Add(node);
                }

            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Chooses the image key and the node tooltip: groups get the group image and label,
        /// datasets get an image and label by their Type plus the description as tooltip on
        /// Cells[1], the Description column. The cases cover Types 1 to 5 and 7 to 9; a non-group
        /// record with any other Type keeps the defaults of a new node and gets no description
        /// tooltip.
        /// </summary>
        private void SetNodeProperties(Node poNode, DatasetsRecord poDSR)
        {
            Logging.TraceEnterMethods(this, "");
            if (poDSR.IsGroup)
            {
                poNode.ImageKey = "dataset_group";
                poNode.Tooltip = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Group;
            }
            else
            {
                switch (poDSR.Type)
                {
                    // Types 1 and 8 later share UpdateValueDataset and UninstallValueSetFile, but
                    // here they get different images and labels.
                    case 1:
                        poNode.ImageKey = "variable";
                        poNode.Tooltip = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Values;
                        poNode.Cells[1].Tooltip = poDSR.Description;
                        break;
                    case 2:
                        poNode.ImageKey = "note_text";
                        poNode.Tooltip = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Notes;
                        poNode.Cells[1].Tooltip = poDSR.Description;
                        break;
                    case 3:
                        poNode.ImageKey = "keyboard";
                        poNode.Tooltip = PritaNex.Handler.LanguageHandler.AllText.Labels.T_AdaptionNodes;
                        poNode.Cells[1].Tooltip = poDSR.Description;
                        break;
                    case 4:
                        poNode.ImageKey = "external_reference";
                        poNode.Tooltip = PritaNex.Handler.LanguageHandler.AllText.Labels.T_ExternalReferences;
                        poNode.Cells[1].Tooltip = poDSR.Description;
                        break;
                    case 5:
                        poNode.ImageKey = "user_group";
                        poNode.Tooltip = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Permissions;
                        poNode.Cells[1].Tooltip = poDSR.Description;
                        break;
                    case 7:
                        poNode.ImageKey = "eye-remove";
                        poNode.Tooltip = PritaNex.Handler.LanguageHandler.AllText.Labels.T_AdaptionFlags;
                        poNode.Cells[1].Tooltip = poDSR.Description;
                        break;
                    case 8:
                        poNode.ImageKey = "variable-repetition";
                        poNode.Tooltip = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RepetitionAnswers;
                        poNode.Cells[1].Tooltip = poDSR.Description;
                        break;
                    case 9:
                        poNode.ImageKey = "time-prediction";
                        poNode.Tooltip = PritaNex.Handler.LanguageHandler.AllText.Labels.T_PredictionEfforts;
                        poNode.Cells[1].Tooltip = poDSR.Description;
                        break;
                }
            }

            Logging.TraceLeaveMethods(this, "");
        }
        /// <summary>
        /// Each call goes back to the engine for the full list; the builds in this class call it
        /// anew each time because buildAdvTree removes entries from the list it receives.
        /// </summary>
        protected override List<DatasetsRecord> GetAllRecords()
        {
            Logging.TraceEnterMethods(this, "");
            return moAMEngine.DAOReadAllDatasets();
        }
        /// <summary>
        /// Rereads the record by ID and treats a null result as deleted. It then builds a group or
        /// dataset message with the record's name, shows it only when pbShowDeleteMessageBox is
        /// true, rebuilds the whole tree with the root selected and returns true; otherwise it
        /// returns false and changes nothing. After a true result the rebuild has replaced every
        /// node, so a node reference the caller still holds is no longer part of the tree.
        /// </summary>
        public bool IsDatasetDeleted(DatasetsRecord poDSR, bool pbShowDeleteMessageBox = true)
        {
            Logging.TraceEnterMethods(this, "");
            bool RvB = false;
            if (moAMEngine.DAOReadDataset(poDSR.ID, true) == null)
            {
                String sMsg;
                if (poDSR.IsGroup)
                {
                    sMsg = String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_GroupIsDeleted, poDSR.Name);
                }
                else
                {
                    sMsg = String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetIsDeleted, poDSR.Name);
                }
                if (pbShowDeleteMessageBox)
                {
                    moFrmMain.InfoMsgDialog(moFrmMain, sMsg);
                }
                // The reload runs whether or not the message is shown, so AfterNodeDrop, which
                // passes false, also ends up with a rebuilt tree.
                this.ReloadDatasetsData();
                RvB = true;
            }
            Logging.TraceLeaveMethods(this, "");
            return RvB;
        }

        #endregion

        #region Functions
        /// <summary>
        /// Works out the parent group for a new group, asks for its name and description in
        /// frmDatasetCUDialog, creates it through the engine and reloads the tree with the new
        /// group selected. The parent is the selected group, the group above a selected dataset, or
        /// the root (Guid.Empty) when nothing is selected or the selected dataset sits at root
        /// level. The existence check runs before the dialog and again after OK, since the record
        /// can leave the store while the dialog is open.
        /// </summary>
        public void CreateDatasetGroup()
        {
            Logging.TraceEnterMethods(this, "");
            Guid PGUID = Guid.Empty;

            DatasetsRecord PDSR = this.GetActiveRecord();
            if (PDSR != null)
            {
                if (PDSR.IsGroup)
                {
                    PGUID = PDSR.ID;
                }
                else
                {
                    // For a dataset at root level the parent Tag is null, so PGUID stays
                    // Guid.Empty and PDSR keeps pointing at the selected dataset; the deletion
                    // checks then test that dataset rather than a group.
                    if (moEventTree.SelectedNode.Parent.Tag != null)
                    {
                        PDSR = (DatasetsRecord)moEventTree.SelectedNode.Parent.Tag;
                        PGUID = PDSR.ID;
                    }
                }
                if (IsDatasetDeleted(PDSR))
                {
                    return;
                }
            }

            frmDatasetCUDialog FormDSCrDi = new frmDatasetCUDialog();

            FormDSCrDi.IdParentGroup = PGUID;
            FormDSCrDi.IsGroup = true;
            FormDSCrDi.StartPosition = FormStartPosition.CenterParent;
            // Names are collected from every record in the store, not only from the target group,
            // and GetNextFileNumber combines them with the default new-group name into the number
            // handed to the create dialog.
            List<String> saNames = new List<String>();
            foreach (DatasetsRecord c in this.GetAllRecords())
            {
                saNames.Add(c.Name);
            }
            int iNextNumber = AMEngine.Helper.StringFunctions.GetNextFileNumber(saNames, PritaNex.Handler.LanguageHandler.AllText.Specials.T_NewGroupDefaultName, true);

            if (FormDSCrDi.ShowDialogCreate(moAMEngine, iNextNumber, moFrmMain) == DialogResult.OK)
            {
                if (PDSR != null)
                {
                    // If OK was chosen but this check finds the record gone, the method returns
                    // with the tree already rebuilt and no group created.
                    if (IsDatasetDeleted(PDSR))
                    {
                        return;
                    }
                }
                Cursor.Current = Cursors.WaitCursor;
                moAMEngine.CreateDatasetsGroup(FormDSCrDi.DatasetOrGroupName, FormDSCrDi.DatasetOrGroupDescription, PGUID);
                // The default of DatasetContentType is the value 0, which is the Type SelectNode
                // then expects on the new group's record.
                this.ReloadDatasetsData(FormDSCrDi.DatasetOrGroupName, PGUID, default(BaseInterchangerComplex.DatasetContentType));
            }
            // Also reached when the dialog is cancelled, where it simply leaves the cursor at its
            // default.
            Cursor.Current = Cursors.Default;
            Logging.TraceLeaveMethods(this, "");
        }
        /// <summary>
        /// Opens the edit dialog for the record of the selected node and saves the changed name and
        /// description through the engine call that matches its Type. The root, which has no Tag,
        /// and an empty selection are ignored. Assessment auto-refresh is suspended here but not
        /// resumed; the double-click handler that calls this method resumes it in its finally
        /// block.
        /// </summary>
        public void EditDatasetOrGroup()
        {
            Logging.TraceEnterMethods(this, "");
            if (moEventTree.SelectedNode != null && moEventTree.SelectedNode.Tag != null)
            {
                moFrmMain.SuspendAssessmentsAutoRefresh();
                DatasetsRecord DSR = (DatasetsRecord)moEventTree.SelectedNode.Tag;
                if (IsDatasetDeleted(DSR))
                {
                    return;
                }
                // The Tag may hold an older copy of the record, so it is read again by ID and the
                // fresh copy replaces the Tag before its values fill the dialog.
                DSR = moAMEngine.DAOReadDataset(DSR.ID, true);
                moEventTree.SelectedNode.Tag = DSR;
                frmDatasetCUDialog FormDSCrDi = new frmDatasetCUDialog();

                FormDSCrDi.IdDataset = DSR.ID;
                FormDSCrDi.DatasetOrGroupName = DSR.Name;
                FormDSCrDi.DatasetOrGroupDescription = DSR.Description;
                FormDSCrDi.StartPosition = FormStartPosition.CenterParent;
                FormDSCrDi.IdParentGroup = DSR.Parent;
                FormDSCrDi.IsGroup = DSR.IsGroup;
                FormDSCrDi.Type = DSR.Type;
                // The lock is taken before the dialog and released in the finally block, which
                // also runs for the early return after the second deletion check, so every path
                // past this call ends with UnLock.
                moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Dataset, DSR.ID, 100, "");
                try
                {
                    if (FormDSCrDi.ShowDialogEdit(moAMEngine, moFrmMain) == DialogResult.OK)
                    {
                        Cursor.Current = Cursors.WaitCursor;
                        // Second check after the dialog; if the record disappeared while it was
                        // open, the edits are dropped and the tree has been rebuilt.
                        if (IsDatasetDeleted(DSR))
                        {
                            return;
                        }
                        DSR.Name = FormDSCrDi.DatasetOrGroupName;
                        DSR.Description = FormDSCrDi.DatasetOrGroupDescription;
                        // Dispatches the save by Type: 0 writes the record with DAOUpdateDatasets,
                        // Types 1 and 8 both use UpdateValueDataset, and each other listed Type
                        // has its own engine call. A Type outside these cases reaches no save
                        // call, although Name and Description are still changed on the record in
                        // the Tag.
                        switch (DSR.Type)
                        {
                            case 0:
                                moAMEngine.DAOUpdateDatasets(new List<DatasetsRecord> { DSR });
                                break;
                            case 1:
                                moAMEngine.UpdateValueDataset(DSR);
                                break;
                            case 2:
                                moAMEngine.UpdateNoteDataset(DSR);
                                break;
                            case 3:
                                moAMEngine.UpdateIndividualizationDataset(DSR);
                                break;
                            case 4:
                                moAMEngine.UpdateExternalReferenceDataset(DSR);
                                break;
                            case 5:
                                moAMEngine.UpdatePermissionDataset(DSR);
                                break;
                            case 7:
                                moAMEngine.UpdateAdaptionFlagDataset(DSR);
                                break;
                            case 8:
                                moAMEngine.UpdateValueDataset(DSR);
                                break;
                            case 9:
                                moAMEngine.UpdatePredictedEffortDataset(DSR);
                                break;
                        }
                        // Stores the updated record back in the node so later actions on it see
                        // the new name and description.
                        moEventTree.SelectedNode.Tag = DSR;
                        Cursor.Current = Cursors.Default;
                    }

                    // Runs after OK and after Cancel alike.
                    this.RefreshSelectedTreeNode();
                }
                finally
                {
                    moAMEngine.UnLock(AMEngine.Engine.LockTarget.Dataset, DSR.ID, "", true);
                }
            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// After a yes/no confirmation, deletes every selected node: datasets directly, and a group
        /// only after DeleteGroupNode has removed everything beneath it and reported success.
        /// Nothing is asked when the selection is empty. The tree is not rebuilt afterwards; each
        /// deleted node is taken out of its parent one by one.
        /// </summary>
        public void DeleteSelectedDatasetRecords()
        {
            Logging.TraceEnterMethods(this, "");
            if (moEventTree.SelectedNodes.Count > 0 && DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_DeleteSelectedDatasetsYN, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Delete, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == System.Windows.Forms.DialogResult.Yes)
            {
                Cursor.Current = Cursors.WaitCursor;
                // The selection is copied into an array first, so removing nodes during the loop
                // does not change the collection being walked.
                Node[] Nodes = new Node[moEventTree.SelectedNodes.Count];
                moEventTree.SelectedNodes.CopyTo(Nodes, 0);
                foreach (Node DirectoryNode in Nodes.ToList<Node>())
                {
                    // The root has no Tag and is skipped if selected. A node without a parent was
                    // already removed together with a selected group and is skipped as well.
                    if (DirectoryNode.Tag != null && DirectoryNode.Parent != null)
                    {
                        if (((DatasetsRecord)DirectoryNode.Tag).IsGroup)
                        {
                            if (DeleteGroupNode(DirectoryNode))
                            {
                                // DeleteDatasetRecord returns true on every path that does not
                                // throw, so a group is removed whenever no exception escapes while
                                // its contents are deleted.
                                DeleteDatasetRecord(DirectoryNode);
                            }
                        }
                        else
                        {
                            DeleteDatasetRecord(DirectoryNode);
                        }
                    }
                }
            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Deletes the contents of a group bottom up and reports whether all of them went: datasets
        /// directly, subgroups by first recursing into them and then deleting the subgroup's own
        /// record only if that recursion succeeded. The group itself is left for the caller.
        /// Example: group G holding dataset D1 and group H with dataset D2 deletes D1, then D2,
        /// then H, returns true, and DeleteSelectedDatasetRecords then deletes G.
        /// </summary>
        private bool DeleteGroupNode(Node poGroupNode)
        {
            Logging.TraceEnterMethods(this, "");
            bool RbSCh = true;
            // The child list is copied before looping, since each deletion removes a node from
            // poGroupNode.Nodes.
            Node[] GroupNodes = new Node[poGroupNode.Nodes.Count];
            poGroupNode.Nodes.CopyTo(GroupNodes, 0);
            foreach (Node GroupNode in GroupNodes.ToList<Node>())
            {
                // Every child is cast to DatasetsRecord; only the root node lacks a Tag, and it is
                // never anyone's child.
                if (((DatasetsRecord)GroupNode.Tag).IsGroup)
                {
                    if (DeleteGroupNode(GroupNode))
                    {
                        DeleteDatasetRecord(GroupNode);
                    }
                    else
                    {
                        // A failed subgroup keeps that subgroup's record and makes the whole
                        // result false, which in turn keeps every group above it.
                        RbSCh = false;
                    }
                }
                else
                {
                    if (!DeleteDatasetRecord(GroupNode))
                    {
                        RbSCh = false;
                    }
                }
            }
            Logging.TraceLeaveMethods(this, "");
            return RbSCh;
        }

        /// <summary>
        /// Removes one record: a group record is deleted from the store under a lock, a dataset is
        /// uninstalled through the engine call for its Type, and then the node is taken out of its
        /// parent's node collection, which leaves the node with no parent.
        /// </summary>
        private bool DeleteDatasetRecord(Node poNode)
        {
            Logging.TraceEnterMethods(this, "");
            DatasetsRecord DSR = (DatasetsRecord)poNode.Tag;

            Cursor.Current = Cursors.WaitCursor;
            if (DSR.IsGroup)
            {
                // Group deletion sits between StartOrRefreshLock and UnLock, with UnLock in
                // finally so the lock is released even when the delete throws.
                moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Dataset, DSR.ID, 100, "");
                try
                {
                    moAMEngine.DAODeleteDatasetRecords(new List<DatasetsRecord> { DSR });
                }
                finally
                {
                    moAMEngine.UnLock(AMEngine.Engine.LockTarget.Dataset, DSR.ID, "", false);
                }
            }
            else
            {
                // Types 1 and 8 both uninstall a value set; a non-group record of Type 0, or of a
                // Type not listed, has no engine call and only loses its tree node.
                switch (DSR.Type)
                {
                    case 0:
                        break;
                    case 1:
                        moAMEngine.UninstallValueSetFile(DSR.ID);
                        break;
                    case 8:
                        moAMEngine.UninstallValueSetFile(DSR.ID);
                        break;
                    case 2:
                        moAMEngine.UninstallNoteSetFile(DSR.ID);
                        break;
                    case 3:
                        moAMEngine.UninstallAdaptionNodeSetFile(DSR.ID);
                        break;
                    case 4:
                        moAMEngine.UninstallExternalReferenceSetFile(DSR.ID);
                        break;
                    case 5:
                        moAMEngine.UninstallPermissionSetFile(DSR.ID);
                        break;
                    case 7:
                        moAMEngine.UninstallAdaptionFlagSetFile(DSR.ID);
                        break;
                    case 9:
                        moAMEngine.UninstallPredictionEffortSetFile(DSR.ID);
                        break;
                }
            }
            // Both callers pass only nodes that are still attached, so Parent is set here.
            poNode.Parent.Nodes.Remove(poNode);

            Cursor.Current = Cursors.WaitCursor;
            Logging.TraceLeaveMethods(this, "");
            // Returns true on every path that does not throw.
            return true;
        }

        /// <summary>
        /// Lets the user pick a dataset file and hands it to the installer for its kind, chosen by
        /// matching the file extension against the seven extensions in the branding settings. The
        /// filter's first entry lists all seven extensions together, followed by one entry per
        /// kind, in the label|*.ext pairs a file dialog filter uses.
        /// </summary>
        public void InstallDatasetFromFile()
        {
            Logging.TraceEnterMethods(this, "");
            moFrmMain.SuspendAssessmentsAutoRefresh();
            PritaNex.LanguageHandler.C_AllText.C_AllLabels AL = PritaNex.Handler.LanguageHandler.AllText.Labels;
            OpenFileDialog FileDialog = new OpenFileDialog()
            {
                InitialDirectory = msDatasetsFolder,
                Filter = AL.T_All + "|*." + moAMEngine.AppHandler.BrandingSettings.ValueSetFileExtension + ";*." + moAMEngine.AppHandler.BrandingSettings.NoteSetFileExtension + ";*." + moAMEngine.AppHandler.BrandingSettings.AdaptionNodeSetFileExtension + ";*." + moAMEngine.AppHandler.BrandingSettings.AdaptionFlagSetFileExtension + ";*." + moAMEngine.AppHandler.BrandingSettings.ReferenceSetFileExtension + ";*." + moAMEngine.AppHandler.BrandingSettings.PermissionSetFileExtension + ";*." + moAMEngine.AppHandler.BrandingSettings.PredictedEffortSetFileExtension +
                           "|" + AL.T_Values + "|*." + moAMEngine.AppHandler.BrandingSettings.ValueSetFileExtension +
                           "|" + AL.T_Notes + "|*." + moAMEngine.AppHandler.BrandingSettings.NoteSetFileExtension +
                           "|" + AL.T_AdaptionNodes + "|*." + moAMEngine.AppHandler.BrandingSettings.AdaptionNodeSetFileExtension +
                           "|" + AL.T_AdaptionFlags + "|*." + moAMEngine.AppHandler.BrandingSettings.AdaptionFlagSetFileExtension +
                           "|" + AL.T_ExternalReferences + "|*." + moAMEngine.AppHandler.BrandingSettings.ReferenceSetFileExtension +
                           "|" + AL.T_Permissions + "|*." + moAMEngine.AppHandler.BrandingSettings.PermissionSetFileExtension +
                           "|" + AL.T_PredictionEfforts + "|*." + moAMEngine.AppHandler.BrandingSettings.PredictedEffortSetFileExtension
            };
            if (FileDialog.ShowDialog() == DialogResult.OK)
            {
                // Only a confirmed dialog updates the remembered folder, both in the field and in
                // the 'DatasetsFolder' setting, so the next dialog opens where this file was
                // found.
                msDatasetsFolder = Path.GetDirectoryName(Path.GetFullPath(FileDialog.FileName));
                moAMEngine.AppHandler.DynamicSettings.SetStringValue("DatasetsFolder", msDatasetsFolder);
                // Path.GetExtension returns the extension with its leading dot, which Substring(1)
                // drops; the rest is lower-cased, so it matches a branding extension only when
                // that is stored in lower case without a dot.
                String sExtension = Path.GetExtension(FileDialog.FileName).Substring(1).ToLower() ?? "";
                // The first matching extension wins; a file whose extension matches none of them
                // is ignored without a message.
                if (sExtension == (moAMEngine.AppHandler.BrandingSettings.ValueSetFileExtension ?? ""))
                {
                    InstallValueSetFromFile(FileDialog.FileName);
                }
                else if (sExtension == (moAMEngine.AppHandler.BrandingSettings.NoteSetFileExtension ?? ""))
                {
                    InstallNoteSetFromFile(FileDialog.FileName);
                }
                else if (sExtension == (moAMEngine.AppHandler.BrandingSettings.AdaptionNodeSetFileExtension ?? ""))
                {
                    InstallAdaptionNodeSetFromFile(FileDialog.FileName);
                }
                else if (sExtension == (moAMEngine.AppHandler.BrandingSettings.ReferenceSetFileExtension ?? ""))
                {
                    InstallExternalReferenceSetFromFile(FileDialog.FileName);
                }
                else if (sExtension == (moAMEngine.AppHandler.BrandingSettings.PermissionSetFileExtension ?? ""))
                {
                    InstallPermissionSetFromFile(FileDialog.FileName);
                }
                else if (sExtension == (moAMEngine.AppHandler.BrandingSettings.AdaptionFlagSetFileExtension ?? ""))
                {
                    InstallAdaptionFlagSetFromFile(FileDialog.FileName);
                }
                else if (sExtension == (moAMEngine.AppHandler.BrandingSettings.PredictedEffortSetFileExtension ?? ""))
                {
                    InstallPredictionEffortSetFromFile(FileDialog.FileName);
                }
            }
            Logging.TraceLeaveMethods(this, "");
        }
        /// <summary>
        /// Installs a value set from an XML file: deserializes it as ValuesSeries from UTF-8,
        /// rejects a file with no actions or a blank name, works out the target group from the
        /// selection, asks before replacing a dataset with the same name, group, extension and
        /// repetition-answers flag, installs through the engine, rebuilds the tree and selects the
        /// new node. The six installers below follow the same steps with their own series type.
        /// </summary>
        private void InstallValueSetFromFile(String psFQDSFilename)
        {
            Logging.TraceEnterMethods(this, "");
            Cursor.Current = Cursors.WaitCursor;
            AuditData.Merge.Series.ValuesSeries VSSR = null;
            // The reader is opened before the try block, and the finally block closes it on every
            // path after that, including the validation messages and exceptions.
            XmlSerializer S = new XmlSerializer(typeof(AuditData.Merge.Series.ValuesSeries));
            StreamReader SR = new StreamReader(psFQDSFilename, System.Text.Encoding.UTF8);
            try
            {
                VSSR = (AuditData.Merge.Series.ValuesSeries)S.Deserialize(SR);
                // Both rejections are reported through HandleException with true as third
                // argument; nothing is installed and the tree is not touched.
                if (VSSR.Actions.Count == 0)
                {
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DatasetContainsNoData), true);
                }
                else if (String.IsNullOrWhiteSpace(VSSR.Name))
                {
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoDatasetName), true);
                }
                else
                {
                    // Target group: the selected group, the group above a selected dataset, or the
                    // root (Guid.Empty) when nothing is selected or the selected dataset sits at
                    // root level.
                    Guid oParentGroupID = Guid.Empty;
                    DatasetsRecord oCurrentRecord = this.GetActiveRecord();
                    if (oCurrentRecord != null)
                    {
                        if (oCurrentRecord.IsGroup)
                        {
                            oParentGroupID = oCurrentRecord.ID;
                        }
                        else
                        {
                            if (moEventTree.SelectedNode.Parent.Tag != null)
                            {
                                oParentGroupID = ((DatasetsRecord)moEventTree.SelectedNode.Parent.Tag).ID;
                            }
                        }
                    }

                    bool bSaveOk = true;
                    // Looks for an existing dataset with the same name in the same group, keyed by
                    // the value-set extension and the repetition-answers flag; a non-null result
                    // means the install would clash with it.
                    DatasetsRecord DSR = moAMEngine.DAOReadDataset(VSSR.Name, oParentGroupID, moAMEngine.AppHandler.BrandingSettings.ValueSetFileExtension, VSSR.RepetitionAnswersOnly);

                    // The existing record's create date and creator are carried into a
                    // replacement; for a new dataset they stay default(DateTime) and an empty
                    // string.
                    DateTime dtCreateDate = new DateTime();
                    String sCreatedBy = String.Empty;
                    bool bReplaceDataset = false;
                    if (DSR != null)
                    {
                        dtCreateDate = DSR.CreateDate;
                        sCreatedBy = DSR.CreatedBy;
                        // A clash blocks saving unless the user agrees to replace.
                        bSaveOk = false;
                        String sGroupName = "";
                        // Name of the target group for the message: the root label when nothing is
                        // selected or the selected dataset is at root level, otherwise the
                        // selected group's name or the name of the group holding the selected
                        // dataset.
                        if (oCurrentRecord == null)
                        {
                            sGroupName = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement;
                        }
                        else
                        {
                            if (oCurrentRecord.IsGroup)
                            {
                                sGroupName = oCurrentRecord.Name;
                            }
                            else
                            {
                                if (moEventTree.SelectedNode.Parent.Tag != null)
                                {
                                    sGroupName = ((DatasetsRecord)moEventTree.SelectedNode.Parent.Tag).Name;
                                }
                                else
                                {
                                    sGroupName = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement;
                                }
                            }
                        }
                        String sTypeName = PritaNex.Handler.LanguageHandler.AllText.Labels.T_Values;
                        // Repetition-answer sets name their kind as the Values label followed by
                        // the RepetitionAnswers label in parentheses.
                        if (VSSR.RepetitionAnswersOnly)
                        {
                            sTypeName = string.Format("{0} ({1})", sTypeName, PritaNex.Handler.LanguageHandler.AllText.Labels.T_RepetitionAnswers);
                        }
                        String sMsg = String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T3_DatasetExists, sTypeName, VSSR.Name, sGroupName);
                        sMsg += Environment.NewLine + Environment.NewLine + PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_ReplaceDatasetYN;
                        if (DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, sMsg, PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                        {
                            bSaveOk = true;
                            bReplaceDataset = true;
                        }
                    }

                    if (bSaveOk)
                    {
                        // A replace passes the existing record's ID, a new install passes
                        // Guid.Empty; the dataset root point and the action count come from the
                        // file.
                        moAMEngine.InstallValueSetFromFile(psFQDSFilename, VSSR.Name, VSSR.Description, VSSR.DatasetRootPoint, PritaNex.Handler.LanguageHandler.AllText.Labels.T_File, VSSR.Actions.Count, bReplaceDataset, DSR == null ? Guid.Empty : DSR.ID, dtCreateDate, sCreatedBy, oParentGroupID, VSSR.RepetitionAnswersOnly);
                        // buildAdvTree is called directly rather than through ReloadDatasetsData,
                        // so the root is not selected first and SelectNode moves the selection
                        // straight to the installed node.
                        buildAdvTree(this.GetAllRecords());
                        // The content type for the lookup follows the repetition-answers flag, the
                        // same flag used in the clash lookup above.
                        if (VSSR.RepetitionAnswersOnly)
                        {
                            SelectNode(VSSR.Name, oParentGroupID, BaseInterchangerComplex.DatasetContentType.RepetitionAnswersOnly);
                        }
                        else
                        {
                            SelectNode(VSSR.Name, oParentGroupID, BaseInterchangerComplex.DatasetContentType.Values);
                        }
                        if (bReplaceDataset)
                        {
                            DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetReplaced, VSSR.Name), PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                        else
                        {
                            DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetInstalled, VSSR.Name), PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                // VSSR is still null only when the failure came from Deserialize or the cast of
                // its result, so the user is told the file is not a valid value set; a later
                // failure is logged and shown as the exception itself.
                if (VSSR == null)
                {
                    moLogger.Error("InstallValueSetFromFile: File '{0}' {1}", psFQDSFilename, "is invalid");
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoValidValuesDatasetFile), false);
                }
                else
                {
                    moLogger.Error("InstallValueSetFromFile: {0}", Ex);
                    moFrmMain.HandleException(moFrmMain, Ex, false);
                }
            }
            finally
            {
                // The cursor is reset here because the validation branches do not reset it
                // themselves.
                SR.Close();
                SR.Dispose();
                Cursor.Current = Cursors.Default;
            }

            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Same flow as InstallValueSetFromFile for external reference sets, with three
        /// differences: the clash lookup uses the reference-set extension and false for the last
        /// argument, the engine call gets an empty string where the value set passes its dataset
        /// root point, and the new node is selected as ExternalReferences.
        /// </summary>
        private void InstallExternalReferenceSetFromFile(String psFQDSFilename)
        {
            Logging.TraceEnterMethods(this, "");
            Cursor.Current = Cursors.WaitCursor;
            AuditData.Merge.Series.ExternalReferencesSeries ERSSR = null;
            XmlSerializer S = new XmlSerializer(typeof(AuditData.Merge.Series.ExternalReferencesSeries));
            StreamReader SR = new StreamReader(psFQDSFilename, System.Text.Encoding.UTF8);
            try
            {
                ERSSR = (AuditData.Merge.Series.ExternalReferencesSeries)S.Deserialize(SR);
                if (ERSSR.Actions.Count == 0)
                {
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DatasetContainsNoData), true);
                }
                else if (String.IsNullOrWhiteSpace(ERSSR.Name))
                {
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoDatasetName), true);
                }
                else
                {
                    Guid oParentGroupID = Guid.Empty;
                    DatasetsRecord oCurrentRecord = this.GetActiveRecord();
                    if (oCurrentRecord != null)
                    {
                        if (oCurrentRecord.IsGroup)
                        {
                            oParentGroupID = oCurrentRecord.ID;
                        }
                        else
                        {
                            if (moEventTree.SelectedNode.Parent.Tag != null)
                            {
                                oParentGroupID = ((DatasetsRecord)moEventTree.SelectedNode.Parent.Tag).ID;
                            }
                        }
                    }

                    bool bSaveOk = true;
                    DatasetsRecord DSR = moAMEngine.DAOReadDataset(ERSSR.Name, oParentGroupID, moAMEngine.AppHandler.BrandingSettings.ReferenceSetFileExtension, false);

                    DateTime dtCreateDate = new DateTime();
                    String sCreatedBy = String.Empty;
                    bool bReplaceDataset = false;
                    if (DSR != null)
                    {
                        dtCreateDate = DSR.CreateDate;
                        sCreatedBy = DSR.CreatedBy;
                        bSaveOk = false;
                        String sGroupName = "";
                        if (oCurrentRecord == null)
                        {
                            sGroupName = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement;
                        }
                        else
                        {
                            if (oCurrentRecord.IsGroup)
                            {
                                sGroupName = oCurrentRecord.Name;
                            }
                            else
                            {
                                if (moEventTree.SelectedNode.Parent.Tag != null)
                                {
                                    sGroupName = ((DatasetsRecord)moEventTree.SelectedNode.Parent.Tag).Name;
                                }
                                else
                                {
                                    sGroupName = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement;
                                }
                            }
                        }
                        String sMsg = String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T3_DatasetExists, PritaNex.Handler.LanguageHandler.AllText.Labels.T_ExternalReferences, ERSSR.Name, sGroupName);
                        sMsg += Environment.NewLine + Environment.NewLine + PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_ReplaceDatasetYN;
                        if (DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, sMsg, PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                        {
                            bSaveOk = true;
                            bReplaceDataset = true;
                        }
                    }

                    if (bSaveOk)
                    {
                        moAMEngine.InstallExternalreferenceSetFromFile(psFQDSFilename, ERSSR.Name, ERSSR.Description, "", PritaNex.Handler.LanguageHandler.AllText.Labels.T_File, ERSSR.Actions.Count, bReplaceDataset, DSR == null ? Guid.Empty : DSR.ID, dtCreateDate, sCreatedBy, oParentGroupID);
                        buildAdvTree(this.GetAllRecords());
                        SelectNode(ERSSR.Name, oParentGroupID, BaseInterchangerComplex.DatasetContentType.ExternalReferences);
                        if (bReplaceDataset)
                        {
                            DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetReplaced, ERSSR.Name), PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                        else
                        {
                            DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetInstalled, ERSSR.Name), PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                // A null series means reading the file as an external reference set failed, so a
                // file-specific message replaces the exception.
                if (ERSSR == null)
                {
                    moLogger.Error("InstallExternalReferenceSetFromFile: File '{0}' {1}", psFQDSFilename, "is invalid");
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoValidExternalReferencesDatasetFile), false);
                }
                else
                {
                    moLogger.Error("InstallExternalRefrenceSetFromFile: {0}", Ex);
                    moFrmMain.HandleException(moFrmMain, Ex, false);
                }
            }
            finally
            {
                SR.Close();
                SR.Dispose();
                Cursor.Current = Cursors.Default;
            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Same flow as InstallValueSetFromFile for permission sets: the clash lookup uses the
        /// permission-set extension and false, the file's dataset root point is passed on as for
        /// value sets, and the new node is selected as Permissions.
        /// </summary>
        private void InstallPermissionSetFromFile(String psFQDSFilename)
        {
            Logging.TraceEnterMethods(this, "");
            Cursor.Current = Cursors.WaitCursor;
            AuditData.Merge.Series.PermissionsSeries PSSR = null;
            XmlSerializer S = new XmlSerializer(typeof(AuditData.Merge.Series.PermissionsSeries));
            StreamReader SR = new StreamReader(psFQDSFilename, System.Text.Encoding.UTF8);
            try
            {
                PSSR = (AuditData.Merge.Series.PermissionsSeries)S.Deserialize(SR);
                if (PSSR.Actions.Count == 0)
                {
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DatasetContainsNoData), true);
                }
                else if (String.IsNullOrWhiteSpace(PSSR.Name))
                {
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoDatasetName), true);
                }
                else
                {
                    Guid oParentGroupID = Guid.Empty;
                    DatasetsRecord oCurrentRecord = this.GetActiveRecord();
                    if (oCurrentRecord != null)
                    {
                        if (oCurrentRecord.IsGroup)
                        {
                            oParentGroupID = oCurrentRecord.ID;
                        }
                        else
                        {
                            if (moEventTree.SelectedNode.Parent.Tag != null)
                            {
                                oParentGroupID = ((DatasetsRecord)moEventTree.SelectedNode.Parent.Tag).ID;
                            }
                        }
                    }

                    bool bSaveOk = true;
                    DatasetsRecord DSR = moAMEngine.DAOReadDataset(PSSR.Name, oParentGroupID, moAMEngine.AppHandler.BrandingSettings.PermissionSetFileExtension, false);

                    DateTime dtCreateDate = new DateTime();
                    String sCreatedBy = String.Empty;
                    bool bReplaceDataset = false;
                    if (DSR != null)
                    {
                        dtCreateDate = DSR.CreateDate;
                        sCreatedBy = DSR.CreatedBy;
                        bSaveOk = false;
                        String sGroupName = "";
                        if (oCurrentRecord == null)
                        {
                            sGroupName = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement;
                        }
                        else
                        {
                            if (oCurrentRecord.IsGroup)
                            {
                                sGroupName = oCurrentRecord.Name;
                            }
                            else
                            {
                                if (moEventTree.SelectedNode.Parent.Tag != null)
                                {
                                    sGroupName = ((DatasetsRecord)moEventTree.SelectedNode.Parent.Tag).Name;
                                }
                                else
                                {
                                    sGroupName = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement;
                                }
                            }
                        }
                        String sMsg = String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T3_DatasetExists, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Permissions, PSSR.Name, sGroupName);
                        sMsg += Environment.NewLine + Environment.NewLine + PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_ReplaceDatasetYN;
                        if (DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, sMsg, PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                        {
                            bSaveOk = true;
                            bReplaceDataset = true;
                        }
                    }

                    if (bSaveOk)
                    {
                        moAMEngine.InstallPermissionSetFromFile(psFQDSFilename, PSSR.Name, PSSR.Description, PSSR.DatasetRootPoint, PritaNex.Handler.LanguageHandler.AllText.Labels.T_File, PSSR.Actions.Count, bReplaceDataset, DSR == null ? Guid.Empty : DSR.ID, dtCreateDate, sCreatedBy, oParentGroupID);
                        buildAdvTree(this.GetAllRecords());
                        SelectNode(PSSR.Name, oParentGroupID, BaseInterchangerComplex.DatasetContentType.Permissions);
                        if (bReplaceDataset)
                        {
                            DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetReplaced, PSSR.Name), PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                        else
                        {
                            DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetInstalled, PSSR.Name), PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                // A null series means the file could not be read as a permission set, so a
                // file-specific message replaces the exception.
                if (PSSR == null)
                {
                    moLogger.Error("InstallPermissionSetFromFile: File '{0}' {1}", psFQDSFilename, "is invalid");
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoValidPermissionsDatasetFile), false);
                }
                else
                {
                    moLogger.Error("InstallPermissionSetFromFile: {0}", Ex);
                    moFrmMain.HandleException(moFrmMain, Ex, false);
                }
            }
            finally
            {
                SR.Close();
                SR.Dispose();
                Cursor.Current = Cursors.Default;
            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Same flow as InstallValueSetFromFile for note sets: lookup with the note-set extension
        /// and false, an empty string instead of a dataset root point, and selection as Notes.
        /// </summary>
        private void InstallNoteSetFromFile(String psFQDSFilename)
        {
            Logging.TraceEnterMethods(this, "");
            Cursor.Current = Cursors.WaitCursor;
            AuditData.Merge.Series.NotesSeries NSSR = null;
            XmlSerializer S = new XmlSerializer(typeof(AuditData.Merge.Series.NotesSeries));
            StreamReader SR = new StreamReader(psFQDSFilename, System.Text.Encoding.UTF8);
            try
            {
                NSSR = (AuditData.Merge.Series.NotesSeries)S.Deserialize(SR);
                if (NSSR.Actions.Count == 0)
                {
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DatasetContainsNoData), true);
                }
                else if (String.IsNullOrWhiteSpace(NSSR.Name))
                {
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoDatasetName), true);
                }
                else
                {
                    Guid oParentGroupID = Guid.Empty;
                    DatasetsRecord oCurrentRecord = this.GetActiveRecord();
                    if (oCurrentRecord != null)
                    {
                        if (oCurrentRecord.IsGroup)
                        {
                            oParentGroupID = oCurrentRecord.ID;
                        }
                        else
                        {
                            if (moEventTree.SelectedNode.Parent.Tag != null)
                            {
                                oParentGroupID = ((DatasetsRecord)moEventTree.SelectedNode.Parent.Tag).ID;
                            }
                        }
                    }

                    bool bSaveOk = true;
                    DatasetsRecord DSR = moAMEngine.DAOReadDataset(NSSR.Name, oParentGroupID, moAMEngine.AppHandler.BrandingSettings.NoteSetFileExtension, false);

                    DateTime dtCreateDate = new DateTime();
                    String sCreatedBy = String.Empty;
                    bool bReplaceDataset = false;
                    if (DSR != null)
                    {
                        dtCreateDate = DSR.CreateDate;
                        sCreatedBy = DSR.CreatedBy;
                        bSaveOk = false;
                        String sGroupName = "";
                        if (oCurrentRecord == null)
                        {
                            sGroupName = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement;
                        }
                        else
                        {
                            if (oCurrentRecord.IsGroup)
                            {
                                sGroupName = oCurrentRecord.Name;
                            }
                            else
                            {
                                if (moEventTree.SelectedNode.Parent.Tag != null)
                                {
                                    sGroupName = ((DatasetsRecord)moEventTree.SelectedNode.Parent.Tag).Name;
                                }
                                else
                                {
                                    sGroupName = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement;
                                }
                            }
                        }
                        String sMsg = String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T3_DatasetExists, PritaNex.Handler.LanguageHandler.AllText.Labels.T_Notes, NSSR.Name, sGroupName);
                        sMsg += Environment.NewLine + Environment.NewLine + PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_ReplaceDatasetYN;
                        if (DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, sMsg, PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                        {
                            bSaveOk = true;
                            bReplaceDataset = true;
                        }
                    }

                    if (bSaveOk)
                    {
                        moAMEngine.InstallNoteSetFromFile(psFQDSFilename, NSSR.Name, NSSR.Description, "", PritaNex.Handler.LanguageHandler.AllText.Labels.T_File, NSSR.Actions.Count, bReplaceDataset, DSR == null ? Guid.Empty : DSR.ID, dtCreateDate, sCreatedBy, oParentGroupID);
                        buildAdvTree(this.GetAllRecords());
                        SelectNode(NSSR.Name, oParentGroupID, BaseInterchangerComplex.DatasetContentType.Notes);
                        if (bReplaceDataset)
                        {
                            DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetReplaced, NSSR.Name), PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                        else
                        {
                            DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetInstalled, NSSR.Name), PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                // A null series means the file could not be read as a note set, so a file-specific
                // message replaces the exception.
                if (NSSR == null)
                {
                    moLogger.Error("InstallNotesSetFromFile: File '{0}' {1}", psFQDSFilename, "is invalid");
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoValidNotesDatasetFile), false);
                }
                else
                {
                    moLogger.Error("InstallNotesSetFromFile: {0}", Ex);
                    moFrmMain.HandleException(moFrmMain, Ex, false);
                }
            }
            finally
            {
                SR.Close();
                SR.Dispose();
                Cursor.Current = Cursors.Default;
            }

            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Same flow as InstallValueSetFromFile for adaption node sets: lookup with the
        /// adaption-node extension and false, an empty dataset root point, and selection as
        /// AdaptionNodes.
        /// </summary>
        private void InstallAdaptionNodeSetFromFile(String psFQDSFilename)
        {
            Logging.TraceEnterMethods(this, "");
            Cursor.Current = Cursors.WaitCursor;
            AuditData.Merge.Series.AdaptionNodeSeries ANSSR = null;
            XmlSerializer S = new XmlSerializer(typeof(AuditData.Merge.Series.AdaptionNodeSeries));
            StreamReader SR = new StreamReader(psFQDSFilename, System.Text.Encoding.UTF8);
            try
            {
                ANSSR = (AuditData.Merge.Series.AdaptionNodeSeries)S.Deserialize(SR);
                if (ANSSR.Actions.Count == 0)
                {
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DatasetContainsNoData), true);
                }
                else if (String.IsNullOrWhiteSpace(ANSSR.Name))
                {
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoDatasetName), true);
                }
                else
                {
                    Guid oParentGroupID = Guid.Empty;
                    DatasetsRecord oCurrentRecord = this.GetActiveRecord();
                    if (oCurrentRecord != null)
                    {
                        if (oCurrentRecord.IsGroup)
                        {
                            oParentGroupID = oCurrentRecord.ID;
                        }
                        else
                        {
                            if (moEventTree.SelectedNode.Parent.Tag != null)
                            {
                                oParentGroupID = ((DatasetsRecord)moEventTree.SelectedNode.Parent.Tag).ID;
                            }
                        }
                    }

                    bool bSaveOk = true;
                    DatasetsRecord DSR = moAMEngine.DAOReadDataset(ANSSR.Name, oParentGroupID, moAMEngine.AppHandler.BrandingSettings.AdaptionNodeSetFileExtension, false);

                    DateTime dtCreateDate = new DateTime();
                    String sCreatedBy = String.Empty;
                    bool bReplaceDataset = false;
                    if (DSR != null)
                    {
                        dtCreateDate = DSR.CreateDate;
                        sCreatedBy = DSR.CreatedBy;
                        bSaveOk = false;
                        String sGroupName = "";
                        if (oCurrentRecord == null)
                        {
                            sGroupName = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement;
                        }
                        else
                        {
                            if (oCurrentRecord.IsGroup)
                            {
                                sGroupName = oCurrentRecord.Name;
                            }
                            else
                            {
                                if (moEventTree.SelectedNode.Parent.Tag != null)
                                {
                                    sGroupName = ((DatasetsRecord)moEventTree.SelectedNode.Parent.Tag).Name;
                                }
                                else
                                {
                                    sGroupName = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement;
                                }
                            }
                        }
                        String sMsg = String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T3_DatasetExists, PritaNex.Handler.LanguageHandler.AllText.Labels.T_AdaptionNodes, ANSSR.Name, sGroupName);
                        sMsg += Environment.NewLine + Environment.NewLine + PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_ReplaceDatasetYN;
                        if (DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, sMsg, PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                        {
                            bSaveOk = true;
                            bReplaceDataset = true;
                        }
                    }

                    if (bSaveOk)
                    {
                        moAMEngine.InstallAdaptionNodeSetFromFile(psFQDSFilename, ANSSR.Name, ANSSR.Description, "", PritaNex.Handler.LanguageHandler.AllText.Labels.T_File, ANSSR.Actions.Count, bReplaceDataset, DSR == null ? Guid.Empty : DSR.ID, dtCreateDate, sCreatedBy, oParentGroupID);
                        buildAdvTree(this.GetAllRecords());
                        SelectNode(ANSSR.Name, oParentGroupID, BaseInterchangerComplex.DatasetContentType.AdaptionNodes);
                        if (bReplaceDataset)
                        {
                            DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetReplaced, ANSSR.Name), PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                        else
                        {
                            DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetInstalled, ANSSR.Name), PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                // A null series means the file could not be read as an adaption node set, so a
                // file-specific message replaces the exception.
                if (ANSSR == null)
                {
                    moLogger.Error("InstallAdaptionNodeSetFromFile: File '{0}' {1}", psFQDSFilename, "is invalid");
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoValidAdaptionNodeDatasetFile), false);
                }
                else
                {
                    moLogger.Error("InstallAdaptionNodeSetFromFile: {0}", Ex);
                    moFrmMain.HandleException(moFrmMain, Ex, false);
                }
            }
            finally
            {
                SR.Close();
                SR.Dispose();
                Cursor.Current = Cursors.Default;
            }

            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Same flow as InstallValueSetFromFile for adaption flag sets: lookup with the
        /// adaption-flag extension and false, an empty dataset root point, and selection as
        /// AdaptionFlags.
        /// </summary>
        private void InstallAdaptionFlagSetFromFile(String psFQDSFilename)
        {
            Logging.TraceEnterMethods(this, "");
            Cursor.Current = Cursors.WaitCursor;
            AuditData.Merge.Series.AdaptionFlagSeries AFSR = null;
            XmlSerializer S = new XmlSerializer(typeof(AuditData.Merge.Series.AdaptionFlagSeries));
            StreamReader SR = new StreamReader(psFQDSFilename, System.Text.Encoding.UTF8);
            try
            {
                AFSR = (AuditData.Merge.Series.AdaptionFlagSeries)S.Deserialize(SR);
                if (AFSR.Actions.Count == 0)
                {
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DatasetContainsNoData), true);
                }
                else if (String.IsNullOrWhiteSpace(AFSR.Name))
                {
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoDatasetName), true);
                }
                else
                {
                    Guid oParentGroupID = Guid.Empty;
                    DatasetsRecord oCurrentRecord = this.GetActiveRecord();
                    if (oCurrentRecord != null)
                    {
                        if (oCurrentRecord.IsGroup)
                        {
                            oParentGroupID = oCurrentRecord.ID;
                        }
                        else
                        {
                            if (moEventTree.SelectedNode.Parent.Tag != null)
                            {
                                oParentGroupID = ((DatasetsRecord)moEventTree.SelectedNode.Parent.Tag).ID;
                            }
                        }
                    }

                    bool bSaveOk = true;
                    DatasetsRecord DSR = moAMEngine.DAOReadDataset(AFSR.Name, oParentGroupID, moAMEngine.AppHandler.BrandingSettings.AdaptionFlagSetFileExtension, false);

                    DateTime dtCreateDate = new DateTime();
                    String sCreatedBy = String.Empty;
                    bool bReplaceDataset = false;
                    if (DSR != null)
                    {
                        dtCreateDate = DSR.CreateDate;
                        sCreatedBy = DSR.CreatedBy;
                        bSaveOk = false;
                        String sGroupName = "";
                        if (oCurrentRecord == null)
                        {
                            sGroupName = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement;
                        }
                        else
                        {
                            if (oCurrentRecord.IsGroup)
                            {
                                sGroupName = oCurrentRecord.Name;
                            }
                            else
                            {
                                if (moEventTree.SelectedNode.Parent.Tag != null)
                                {
                                    sGroupName = ((DatasetsRecord)moEventTree.SelectedNode.Parent.Tag).Name;
                                }
                                else
                                {
                                    sGroupName = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement;
                                }
                            }
                        }
                        String sMsg = String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T3_DatasetExists, PritaNex.Handler.LanguageHandler.AllText.Labels.T_AdaptionFlags, AFSR.Name, sGroupName);
                        sMsg += Environment.NewLine + Environment.NewLine + PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_ReplaceDatasetYN;
                        if (DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, sMsg, PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                        {
                            bSaveOk = true;
                            bReplaceDataset = true;
                        }
                    }

                    if (bSaveOk)
                    {
                        moAMEngine.InstallAdaptionFlagSetFromFile(psFQDSFilename, AFSR.Name, AFSR.Description, "", PritaNex.Handler.LanguageHandler.AllText.Labels.T_File, AFSR.Actions.Count, bReplaceDataset, DSR == null ? Guid.Empty : DSR.ID, dtCreateDate, sCreatedBy, oParentGroupID);
                        buildAdvTree(this.GetAllRecords());
                        SelectNode(AFSR.Name, oParentGroupID, BaseInterchangerComplex.DatasetContentType.AdaptionFlags);
                        if (bReplaceDataset)
                        {
                            DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetReplaced, AFSR.Name), PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                        else
                        {
                            DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetInstalled, AFSR.Name), PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                // A null series means the file could not be read as an adaption flag set, so a
                // fixed message replaces the exception.
                if (AFSR == null)
                {
                    moLogger.Error("InstallAdaptionFlagSetFromFile: File '{0}' {1}", psFQDSFilename, "is invalid");
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoValidAdaptionNodeDatasetFile), false);
                }
                else
                {
                    moLogger.Error("InstallAdaptionFlagSetFromFile: {0}", Ex);
                    moFrmMain.HandleException(moFrmMain, Ex, false);
                }
            }
            finally
            {
                SR.Close();
                SR.Dispose();
                Cursor.Current = Cursors.Default;
            }

            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Same flow as InstallValueSetFromFile for predicted-effort sets: lookup with the
        /// predicted-effort extension and false, the file's dataset root point passed on, and
        /// selection as PredictedEfforts.
        /// </summary>
        private void InstallPredictionEffortSetFromFile(String psFQDSFilename)
        {
            Logging.TraceEnterMethods(this, "");
            Cursor.Current = Cursors.WaitCursor;
            AuditData.Merge.Series.PredictedEffortSeries VSSR = null;
            XmlSerializer S = new XmlSerializer(typeof(AuditData.Merge.Series.PredictedEffortSeries));
            StreamReader SR = new StreamReader(psFQDSFilename, System.Text.Encoding.UTF8);
            try
            {
                VSSR = (AuditData.Merge.Series.PredictedEffortSeries)S.Deserialize(SR);
                if (VSSR.Actions.Count == 0)
                {
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_DatasetContainsNoData), true);
                }
                else if (String.IsNullOrWhiteSpace(VSSR.Name))
                {
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoDatasetName), true);
                }
                else
                {
                    Guid oParentGroupID = Guid.Empty;
                    DatasetsRecord oCurrentRecord = this.GetActiveRecord();
                    if (oCurrentRecord != null)
                    {
                        if (oCurrentRecord.IsGroup)
                        {
                            oParentGroupID = oCurrentRecord.ID;
                        }
                        else
                        {
                            if (moEventTree.SelectedNode.Parent.Tag != null)
                            {
                                oParentGroupID = ((DatasetsRecord)moEventTree.SelectedNode.Parent.Tag).ID;
                            }
                        }
                    }

                    bool bSaveOk = true;
                    DatasetsRecord DSR = moAMEngine.DAOReadDataset(VSSR.Name, oParentGroupID, moAMEngine.AppHandler.BrandingSettings.PredictedEffortSetFileExtension, false);

                    DateTime dtCreateDate = new DateTime();
                    String sCreatedBy = String.Empty;
                    bool bReplaceDataset = false;
                    if (DSR != null)
                    {
                        dtCreateDate = DSR.CreateDate;
                        sCreatedBy = DSR.CreatedBy;
                        bSaveOk = false;
                        String sGroupName = "";
                        if (oCurrentRecord == null)
                        {
                            sGroupName = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement;
                        }
                        else
                        {
                            if (oCurrentRecord.IsGroup)
                            {
                                sGroupName = oCurrentRecord.Name;
                            }
                            else
                            {
                                if (moEventTree.SelectedNode.Parent.Tag != null)
                                {
                                    sGroupName = ((DatasetsRecord)moEventTree.SelectedNode.Parent.Tag).Name;
                                }
                                else
                                {
                                    sGroupName = PritaNex.Handler.LanguageHandler.AllText.Labels.T_RootElement;
                                }
                            }
                        }
                        String sMsg = String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T3_DatasetExists, PritaNex.Handler.LanguageHandler.AllText.Labels.T_PredictedEffort, VSSR.Name, sGroupName);
                        sMsg += Environment.NewLine + Environment.NewLine + PritaNex.Handler.LanguageHandler.AllText.Messages.Questions.T_ReplaceDatasetYN;
                        if (DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, sMsg, PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                        {
                            bSaveOk = true;
                            bReplaceDataset = true;
                        }
                    }

                    if (bSaveOk)
                    {
                        moAMEngine.InstallPredictedEffortSetFromFile(psFQDSFilename, VSSR.Name, VSSR.Description, VSSR.DatasetRootPoint, PritaNex.Handler.LanguageHandler.AllText.Labels.T_File, VSSR.Actions.Count, bReplaceDataset, DSR == null ? Guid.Empty : DSR.ID, dtCreateDate, sCreatedBy, oParentGroupID);
                        buildAdvTree(this.GetAllRecords());
                        SelectNode(VSSR.Name, oParentGroupID, BaseInterchangerComplex.DatasetContentType.PredictedEfforts);
                        if (bReplaceDataset)
                        {
                            DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetReplaced, VSSR.Name), PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                        else
                        {
                            DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain, String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DatasetInstalled, VSSR.Name), PritaNex.Handler.LanguageHandler.AllText.Labels.T_InstallDatasetFromFile, MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                // A null series means the file could not be read as a predicted-effort set, so a
                // file-specific message replaces the exception.
                if (VSSR == null)
                {
                    moLogger.Error("InstallPredictionEffortSetFromFile: File '{0}' {1}", psFQDSFilename, "is invalid");
                    moFrmMain.HandleException(moFrmMain, new Exception(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T_NoValidPredictedEffortsDatasetFile), false);
                }
                else
                {
                    moLogger.Error("InstalllPredictionEffortSetFromFile: {0}", Ex);
                    moFrmMain.HandleException(moFrmMain, Ex, false);
                }
            }
            finally
            {
                SR.Close();
                SR.Dispose();
                Cursor.Current = Cursors.Default;
            }

            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Opens the bookings import dialog for a target group: the selected group, the group above
        /// a selected dataset, or null when nothing is selected or the selected dataset sits at
        /// root level. Auto-refresh is suspended before the dialog; this method neither reloads the
        /// tree nor resumes the refresh itself.
        /// </summary>
        public void InstallValueSetFromBookings()
        {
            Logging.TraceEnterMethods(this, "");
            moFrmMain.SuspendAssessmentsAutoRefresh();
            DatasetsRecord oCR = this.GetActiveRecord();
            if (oCR != null)
            {
                if (!oCR.IsGroup)
                {
                    oCR = null;
                    if (moEventTree.SelectedNode.Parent.Tag != null)
                    {
                        oCR = (DatasetsRecord)moEventTree.SelectedNode.Parent.Tag;
                    }
                }
            }
            frmImportDataDialog FormDSIn = new frmImportDataDialog();
            FormDSIn.ShowImportDialog(moAMEngine, moFrmMain, oCR);
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Opens the install-from-assessment dialog with the same target-group rule and passes the
        /// optional assessment on unchanged. Casting a null parent Tag yields null, so a dataset at
        /// root level gives a null group here as well.
        /// </summary>
        public void InstallDatasetFromAssessment(AssessmentsRecord poAR = null)
        {
            Logging.TraceEnterMethods(this, "");
            moFrmMain.SuspendAssessmentsAutoRefresh();
            DatasetsRecord oCR = this.GetActiveRecord();
            if (oCR != null)
            {
                if (!oCR.IsGroup)
                {
                    oCR = (DatasetsRecord)moEventTree.SelectedNode.Parent.Tag;
                }
            }
            frmInstallDatasetDialog FormDSIn = new frmInstallDatasetDialog();
            FormDSIn.ShowInstallDialog(moAMEngine, moFrmMain, oCR, poAR);
            Logging.TraceLeaveMethods(this, "");
        }
        #endregion

        #region EventHandler
        /// <summary>
        /// Opens the edit dialog on double-click, but only when the tree's Name is
        /// 'advDatasetsTree'. The finally block resets the cursor and resumes assessment
        /// auto-refresh, which EditDatasetOrGroup leaves suspended.
        /// </summary>
        private void moEventTree_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                moFrmMain.SuspendAssessmentsAutoRefresh();
                if (this.moEventTree.Name == "advDatasetsTree")
                {
                    this.EditDatasetOrGroup();
                }
            }
            catch (Exception Exc)
            {
                // The first four characters, upper-cased, are compared with 'INF_'; such messages
                // are logged as information without those four characters while the dialog shows
                // the full text, and any other exception is logged as an error and passed to
                // HandleException.
                if (Exc.Message.Substring(0, 4).ToUpper() == "INF_")
                {
                    moLogger.Info("advDatasetTree_MouseDoubleClick: {0}", Exc.Message.Substring(4));
                    moFrmMain.ErrorMsgDialog(moFrmMain, Exc.Message);
                }
                else
                {
                    moLogger.Error("advDatasetTree_MouseDoubleClick: {0}", Exc);
                    moFrmMain.HandleException(moFrmMain, Exc, false);
                }
            }
            finally
            {
                Cursor.Current = Cursors.Default;
                moFrmMain.ResumeAssessmentsAutoRefresh();
            }
            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Decides while dragging whether a drop is allowed. A move is allowed onto the root or
        /// onto a group node, and only when GetDatasetTreeSibling returns 0 for every dragged
        /// record's name and Type in that target. Example: dragging 'A' and 'B' into group G where
        /// G already holds a 'B' of the same Type gives Move for 'A', then None for 'B' and the
        /// loop stops, so the drop is refused.
        /// </summary>
        private void moEventTree_NodeDragFeedback(object sender, TreeDragFeedbackEventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                // Starting from None means any path that does not set Move refuses the drop,
                // including a drop with no parent node or an empty list of dragged nodes.
                e.Effect = DragDropEffects.None;
                if (e.ParentNode != null)
                {
                    if (e.ParentNode.Tag == null)
                    {
                        foreach (Node NDrag in ((MultiNodeTreeDragFeedbackEventArgs)e).DragNodes)
                        {
                            DatasetsRecord Drec = (DatasetsRecord)NDrag.Tag;
                            // The name is passed without trailing whitespace, and the root target
                            // is looked up with Guid.Empty as its ID.
                            if (moAMEngine.GetDatasetTreeSibling(Drec.Name.TrimEnd(), Guid.Empty, Drec.Type) == 0)
                            {
                                e.Effect = DragDropEffects.Move;
                            }
                            else
                            {
                                e.Effect = DragDropEffects.None;
                                break;
                            }
                        }
                    }
                    else
                    {
                        // A Tag of another type, or a target that is a plain dataset, leaves the
                        // effect at None, so datasets cannot become parents by drag and drop.
                        if (e.ParentNode.Tag.GetType() == typeof(DatasetsRecord))
                        {
                            DatasetsRecord GDrec = (DatasetsRecord)e.ParentNode.Tag;
                            if (GDrec.IsGroup)
                            {
                                foreach (Node NDrag in ((MultiNodeTreeDragFeedbackEventArgs)e).DragNodes)
                                {
                                    DatasetsRecord Drec = (DatasetsRecord)NDrag.Tag;
                                    if (moAMEngine.GetDatasetTreeSibling(Drec.Name.TrimEnd(), GDrec.ID, Drec.Type) == 0)
                                    {
                                        e.Effect = DragDropEffects.Move;
                                    }
                                    else
                                    {
                                        e.Effect = DragDropEffects.None;
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                // A failure is logged and shown; the effect keeps whatever value it had when the
                // exception was raised.
                moLogger.Error("advDatasetsTree_NodeDragFeedback: {0}", Ex);
                moFrmMain.HandleException(moFrmMain, Ex, false);
            }

            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// Before a user drop, rereads the target group by ID and cancels the drop with a message
        /// when it is no longer in the store. Drops marked eTreeAction.Code skip the check, and a
        /// drop onto the root, whose Tag is null, is never checked.
        /// </summary>
        private void moEventTree_BeforeNodeDrop(object sender, TreeDragDropEventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                if (e.Action != eTreeAction.Code)
                {
                    if (e.NewParentNode.Tag != null)
                    {
                        if (moAMEngine.DAOReadDataset(((DatasetsRecord)e.NewParentNode.Tag).ID, true) == null)
                        {
                            String sMsg;
                            // The message template takes two line breaks as its only argument.
                            sMsg = String.Format(PritaNex.Handler.LanguageHandler.AllText.Messages.Informations.T1_DragDropTargetElementIsDeleted, Environment.NewLine + Environment.NewLine);
                            moFrmMain.InfoMsgDialog(moFrmMain, sMsg);
                            e.Cancel = true;
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                moLogger.Error(Ex, "advDatasetTree_BeforeNodeDrop: {0}", Ex.Message);
                moFrmMain.HandleException(moFrmMain, Ex, false);
            }

            Logging.TraceLeaveMethods(this, "");
        }

        /// <summary>
        /// After a user drop, saves the new parent of every dropped record that still exists, then
        /// re-sorts the dropped nodes inside the new parent and selects the dropped node. Each
        /// record is reread before Parent changes so the save writes current values, and all
        /// changes go to the engine in one DAOUpdateDatasets call. Reinsertions are marked
        /// eTreeAction.Code, which the Action checks in these handlers treat as not coming from the
        /// user.
        /// </summary>
        private void moEventTree_AfterNodeDrop(object sender, TreeDragDropEventArgs e)
        {
            Logging.TraceEnterMethods(this, "");
            try
            {
                if (e.Action != eTreeAction.Code)
                {
                    List<DatasetsRecord> DIDSRL = new List<DatasetsRecord>();
                    foreach (Node DNode in e.Nodes)
                    {
                        DatasetsRecord DIDSPR = (DatasetsRecord)DNode.Tag;
                        // The check passes false, so a record that vanished raises no message box;
                        // it is left out of the save, and IsDatasetDeleted has then already
                        // rebuilt the tree.
                        if (IsDatasetDeleted(DIDSPR, false) == false)
                        {
                            DIDSPR = moAMEngine.DAOReadDataset(DIDSPR.ID, true);
                            DNode.Tag = DIDSPR;
                            // A drop onto the root, whose Tag is null, makes the record top-level
                            // with Parent Guid.Empty.
                            if (e.NewParentNode.Tag == null)
                            {
                                DIDSPR.Parent = Guid.Empty;
                            }
                            else
                            {
                                DIDSPR.Parent = ((DatasetsRecord)e.NewParentNode.Tag).ID;
                            }
                            DIDSRL.Add(DIDSPR);
                        }
                    }
                    moAMEngine.DAOUpdateDatasets(DIDSRL);
                    Int32 iInsPos = 0;
                    // All dropped nodes come out first, so the position search below only compares
                    // against nodes already in the target, plus those reinserted before it.
                    foreach (Node DNode in e.Nodes)
                    {
                        // Nodes aus NewParentNode entfernen
                        e.NewParentNode.Nodes.Remove(DNode);

                    }
                    // Finds each dropped node's place among the children: groups come before
                    // datasets, and within each kind nodes follow the order of their lower-cased
                    // text, a node going before the first existing node of its kind that compares
                    // equal or greater. Example: with children [group alpha, group gamma, dataset
                    // beta, dataset delta], a dropped dataset 'charlie' passes both groups and
                    // 'beta' and lands at index 3 before 'delta'; a dropped group 'beta' passes
                    // 'alpha' and stops at 'gamma', index 1.
                    foreach (Node DNode in e.Nodes)
                    {
                        // Reset for each dropped node; nodes reinserted earlier in this loop are
                        // now existing children and are counted too.
                        iInsPos = 0;
                        foreach (Node ExistingNode in e.NewParentNode.Nodes)
                        {
                            // einzugebender Knoten gruppe?
                            if (((DatasetsRecord)DNode.Tag).IsGroup)
                            {
                                // A group stops at the first dataset, so a group never lands after
                                // any dataset.
                                if (((DatasetsRecord)ExistingNode.Tag).IsGroup)
                                {
                                    if (String.Compare(DNode.Text.ToLower(), ExistingNode.Text.ToLower()) <= 0)
                                    {
                                        break;
                                    }
                                    iInsPos++;
                                }
                                else
                                {
                                    break;
                                }
                            }
                            else
                            {
                                // A dataset steps over every group, so it never lands before the
                                // end of the groups.
                                if (((DatasetsRecord)ExistingNode.Tag).IsGroup)
                                {
                                    iInsPos++;
                                    continue;
                                }
                                else
                                {
                                    if (String.Compare(DNode.Text.ToLower(), ExistingNode.Text.ToLower()) <= 0)
                                    {
                                        break;
                                    }
                                    iInsPos++;
                                }
                            }

                        }
                        // iInsPos can reach at most the child count; equal to it means the node
                        // belongs at the end, which Add handles.
                        if (iInsPos > e.NewParentNode.Nodes.Count - 1)
                        {
                            e.NewParentNode.Nodes.Add(DNode, eTreeAction.Code);
                        }
                        else
                        {
                            e.NewParentNode.Nodes.Insert(iInsPos, DNode, eTreeAction.Code);
                        }
                    }

                    // Selects the node the drop event names, again marked as a code action.
                    this.moEventTree.SelectNode(e.Node, eTreeAction.Code);
                }
            }
            catch (Exception Ex)
            {
                moLogger.Error(Ex, "advDatasetTree_AfterNodeDrop: {0}", Ex.Message);
                moFrmMain.HandleException(moFrmMain, Ex, false);
            }
            Logging.TraceLeaveMethods(this, "");
        }
        #endregion
    }
}
