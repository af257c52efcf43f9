/*
 * Shows subject records and subject groups as a tree under a fixed root node, and lets the user
 * create, edit, delete and drag them between groups. The tree is rebuilt from the full record list
 * that the engine reads, and each node's Tag holds its SubjectsRecord, except the root, whose Tag
 * is null. Before an action changes a record, it re-reads that record to catch deletion by someone
 * else. Edits and deletes hold an engine lock while they write through the DAO methods, then
 * reload or patch the tree. Reloads suspend the main form's assessments auto-refresh and resume it
 * afterwards. A double-click edit raises SubjectEdited when renaming a subject also changed its
 * assessments.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Linq;
using DevComponents.AdvTree;
using DevComponents.DotNetBar;

using static PritaNex.Handler;
using AMEngine.Helper;
using RenvaTix.GUI.ModalForms;
using RenvaTix.GUIControllers;
using auditDAO.Records;
using auditDAO.Queries;
using RenviVik;


namespace RenvaTix.GUIControllers
{
  /// <summary>
  /// Works on trees whose node Tags are SubjectsRecord or null; moTree, moAMEngine and moFrmMain
  /// are inherited members, not declared here.
  /// </summary>
  public class TreeSubjectController : TreeRecordController<SubjectsRecord>
  {
    /// <summary>
    /// Returned through the moLogger override so inherited code logs under this class's name.
    /// </summary>
    private readonly NLog.Logger _Logger = NLog.LogManager.GetCurrentClassLogger();
    /// <summary>
    /// Backing field for moEventTree; read and replaced only under lock(this) in the property.
    /// </summary>
    private AdvTree _moEventTree;
    /// <summary>
    /// Assigning a tree moves the double-click and drag-drop handlers from the previous tree to the
    /// new one, so a tree never carries the handlers twice and a replaced tree stops calling in.
    /// </summary>
    private AdvTree moEventTree
    {
      get { lock (this) { return _moEventTree; } }
      set
      {
        lock (this)
        {
          // Detaching before the swap keeps the old control from raising events into this
          // controller.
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
    }


    public TreeSubjectController(AMEngine.Engine poAMEngine, AdvTree poAdvTree,
      frmMain poFrmMain) : base(poAMEngine, poAdvTree, poFrmMain)
    {
      Logging.TraceEnterMethods(this, "");

      // Goes through the property setter so the event handlers get attached.
      moEventTree = poAdvTree;

      Logging.TraceLeaveMethods(this, "");
    }



    protected override NLog.Logger moLogger 
    {
      get { return _Logger; }
    }

    /// <summary>
    /// Walks every node recursively and calls EnsureVisible on group nodes, which expands their
    /// ancestors; the root has a null Tag and is skipped, while any other Tag is cast to
    /// SubjectsRecord.
    /// </summary>
    protected override void ExpandAllGroupNodes(Node poNode)
    {
      if (poNode.Tag != null && ((SubjectsRecord)poNode.Tag).IsGroup)
      {
        poNode.EnsureVisible();
      }
      foreach (Node voNode in poNode.Nodes)
      {
        ExpandAllGroupNodes(voNode);
      }
    }

    protected override void SetupControls()
    {
      Logging.TraceEnterMethods(this, "");

      // This image list must contain the keys "root", "subject_group" and "subject" used for node
      // images.
      moTree.ImageList = moAMEngine.AppHandler.IconHandler.ImageList();
      DevComponents.AdvTree.ColumnHeader voCol;
      // Each column's Tag holds the FieldInfo of the SubjectsRecord public field it shows;
      // GetField returns null if no public field has that name.
      voCol = new DevComponents.AdvTree.ColumnHeader(LanguageHandler.AllText.Labels.T_Name)
      {
        Tag = typeof(SubjectsRecord).GetField("Name")
      };
      voCol.Width.Absolute = 230;
      moTree.Columns.Add(voCol);

      voCol = new DevComponents.AdvTree.ColumnHeader(LanguageHandler.AllText.Labels.T_Description)
      {
        Tag = typeof(SubjectsRecord).GetField("Description")
      };
      voCol.Width.Absolute = 385;
      moTree.Columns.Add(voCol);

      voCol = new DevComponents.AdvTree.ColumnHeader(LanguageHandler.AllText.Labels.T_ModifyDate)
      {
        Tag = typeof(SubjectsRecord).GetField("ModifyDate")
      };
      voCol.Width.Absolute = 80;
      moTree.Columns.Add(voCol);

      voCol = new DevComponents.AdvTree.ColumnHeader(LanguageHandler.AllText.Labels.T_CreateDate)
      {
        Tag = typeof(SubjectsRecord).GetField("CreateDate")
      };
      voCol.Width.Absolute = 80;
      moTree.Columns.Add(voCol);

      // Fills the tree only after all four columns exist, because every node is built with four
      // cells.
      ReloadSubjectsData();

      Logging.TraceLeaveMethods(this, "");
    }

    /// <summary>
    /// Builds a node with its default cell plus three word-wrapped cells, one per column after
    /// Name. Markup is off so names containing markup-like text show literally.
    /// </summary>
    private Node GetEmptyAdvSubjectNode()
    {
      Logging.TraceEnterMethods(this, "");
      Node voNode = new Node();
      voNode.Cells[0].TextMarkupEnabled = false;

      Cell voCell = new Cell()
      {
        StyleNormal = new ElementStyle()
      };
      voCell.StyleNormal.WordWrap = true;
      voCell.TextMarkupEnabled = false;
      voNode.Cells.Add(voCell);

      voCell = new Cell()
      {
        StyleNormal = new ElementStyle()
      };
      voCell.StyleNormal.WordWrap = true;
      voCell.TextMarkupEnabled = false;
      voNode.Cells.Add(voCell);

      voCell = new Cell()
      {
        StyleNormal = new ElementStyle()
      };
      voCell.StyleNormal.WordWrap = true;
      voCell.TextMarkupEnabled = false;
      voNode.Cells.Add(voCell);

      Logging.TraceLeaveMethods(this, "");

      return voNode;
    }

    public void ReloadSubjectsData()
    {
      Logging.TraceEnterMethods(this, "");
      // Wait cursor and suspended auto-refresh cover the full rebuild; afterwards only the root is
      // selected.
      Cursor.Current = Cursors.WaitCursor;
      moFrmMain.SuspendAssessmentsAutoRefresh();
      buildAdvTree(GetAllRecords());
      SelectRootNode();
      moFrmMain.ResumeAssessmentsAutoRefresh();
      Cursor.Current = Cursors.Default;
      Logging.TraceLeaveMethods(this, "");
    }

    /// <summary>
    /// Same rebuild as the public overload, but reselects the node with the given text under the
    /// given parent group, used after creating a record.
    /// </summary>
    private void ReloadSubjectsData(string psNodeText, Guid poParentGroupId)
    {
      Logging.TraceEnterMethods(this, "");
      Cursor.Current = Cursors.WaitCursor;
      moFrmMain.SuspendAssessmentsAutoRefresh();
      buildAdvTree(GetAllRecords());
      SelectNode(psNodeText, poParentGroupId);
      moFrmMain.ResumeAssessmentsAutoRefresh();
      Cursor.Current = Cursors.Default;
      Logging.TraceLeaveMethods(this, "");
    }

    /// <summary>
    /// Repeatedly asks FindNodeByText for the next node with this text, keeping one only if its
    /// parent matches: the root (null Tag) for Guid.Empty, or the group with that ID. Example:
    /// subjects named "A" at top level and in group G; with G's ID the top-level hit is skipped and
    /// the search continues. Returns without selecting if no match is found; empty text does
    /// nothing.
    /// </summary>
    protected void SelectNode(string psNodeText, Guid poGroupID)
    {
      Logging.TraceEnterMethods(this, "");
      if (!string.IsNullOrEmpty(psNodeText))
      {
        Node voNode = moEventTree.Nodes[0];
        while (true)
        {
          voNode = moEventTree.FindNodeByText(psNodeText, voNode, false);
          if (voNode == null)
          {
            Logging.TraceLeaveMethods(this, "");
            return;
          }
          // Null text is treated as empty so the comparison never throws.
          if ((voNode.Text ?? "") == (psNodeText ?? ""))
          {
            if ((voNode.Parent.Tag == null) && (poGroupID == System.Guid.Empty))
            {
              break;
            }
            if ((voNode.Parent.Tag != null) && ((SubjectsRecord)voNode.Parent.Tag).ID == poGroupID)
            {
              break;
            }
          }
        }
        voNode.EnsureVisible();
        moEventTree.SelectNode(voNode, eTreeAction.Code);
      }
      Logging.TraceLeaveMethods(this, "");
    }

    /// <summary>
    /// Clears the tree, adds the root node, then attaches every record whose Parent is Guid.Empty.
    /// Each of these records is built out recursively. The loop runs over a ToList copy because
    /// top-level records are removed from poSRL as they are placed. The shrunken list is what the
    /// recursion scans.
    /// </summary>
    protected override void buildAdvTree(List<SubjectsRecord> poSRL)
    {
      Logging.TraceEnterMethods(this, "");
      moTree.Nodes.Clear();
      moTree.BeginUpdate();
      Node advElemnt = GetEmptyAdvSubjectNode();
      advElemnt.Text = LanguageHandler.AllText.Labels.T_RootElement;
      advElemnt.ImageKey = "root";
      moTree.Nodes.Add(advElemnt);
      foreach (SubjectsRecord voSR in poSRL.ToList())
      {
        // Guid.Empty as Parent marks a top-level record that hangs directly under the root.
        if (voSR.Parent.Equals(System.Guid.Empty))
        {
          Node voNode = GetEmptyAdvSubjectNode();
          // set tag
          voNode.Tag = voSR;
          UpdateTreeNodeByRecord(voNode);
          advElemnt.Nodes.Add(voNode);
          SetNodeProperties(voNode, voSR);
          // Removing the placed record keeps the recursion from scanning it; the caller's list is
          // changed as a side effect.
          poSRL.Remove(voSR);
          BuildAdvTreeRec(voNode, poSRL);
        }
      }
      // Only the root is expanded; deeper groups stay collapsed.
      moTree.Nodes[0].Expand();
      moTree.EndUpdate();
      Logging.TraceLeaveMethods(this, "");
    }

    /// <summary>
    /// Scans the whole remaining list for records whose Parent equals this node's ID, and recurses
    /// only into groups. Nested records are not removed, so every level rescans the full list.
    /// Records whose Parent is a non-group, or an ID not reached from the root, never appear.
    /// Children keep the order of the list.
    /// </summary>
    private void BuildAdvTreeRec(Node poParentNode, List<SubjectsRecord> poSRL)
    {
      Logging.TraceEnterMethods(this, "");
      foreach (SubjectsRecord voSR in poSRL)
      {
        if (((SubjectsRecord)poParentNode.Tag).ID.Equals(voSR.Parent))
        {
          Node voNode = GetEmptyAdvSubjectNode();
          SetNodeProperties(voNode, voSR);
          // set tag
          voNode.Tag = voSR;
          UpdateTreeNodeByRecord(voNode);
          if (voSR.IsGroup)
          {
            BuildAdvTreeRec(voNode, poSRL);
          }
          // The child is added after its own subtree has been filled.
          poParentNode.Nodes.Add(voNode);
        }
      }
      Logging.TraceLeaveMethods(this, "");
    }

    /// <summary>
    /// Picks the image key and node tooltip by IsGroup; in both cases the description column's cell
    /// gets the description as its tooltip.
    /// </summary>
    private void SetNodeProperties(Node poNode, SubjectsRecord poSR)
    {
      Logging.TraceEnterMethods(this, "");
      if (poSR.IsGroup)
      {
        poNode.ImageKey = "subject_group";
        poNode.Tooltip = LanguageHandler.AllText.Labels.T_Group;
        poNode.Cells[1].Tooltip = poSR.Description;
      }
      else
      {
        poNode.ImageKey = "subject";
        poNode.Tooltip = LanguageHandler.AllText.Labels.T_Subject;
        poNode.Cells[1].Tooltip = poSR.Description;
      }
      Logging.TraceLeaveMethods(this, "");
    }

    protected override List<SubjectsRecord> GetAllRecords()
    {
      Logging.TraceEnterMethods(this, "");

      List<SubjectsRecord> voResult = moAMEngine.DAOReadAllSubjects();

      return voResult;
    }

    /// <summary>
    /// Re-reads the record by ID; a null result means it no longer exists. In that case it
    /// optionally shows a group or subject message, rebuilds the whole tree and returns true. The
    /// rebuild replaces every node, so node references the caller still holds are no longer in the
    /// tree.
    /// </summary>
    public bool IsSubjectDeleted(SubjectsRecord poSR, bool ShowDeletedMessageBox = true)
    {
      Logging.TraceEnterMethods(this, "");
      bool voResult = false;
      if (moAMEngine.DAOReadSubject(poSR.ID, true) == null)
      {
        string message;
        if (poSR.IsGroup)
        {
          message = string.Format(LanguageHandler.AllText.Messages.Informations.T1_GroupIsDeleted,
          poSR.Name);
        }
        else
        {
          message = string.Format(LanguageHandler.AllText.Messages.Informations.T1_SubjectIsDeleted,
          poSR.Name);
        }
        if (ShowDeletedMessageBox)
        {
          moFrmMain.InfoMsgDialog(moFrmMain, message);
        }

        ReloadSubjectsData();
        voResult = true;
      }
      Logging.TraceLeaveMethods(this, "");
      return voResult;
    }

    /// <summary>
    /// Picks the parent group for the new record. With a group selected, it is the group itself.
    /// With a subject inside a group selected, it is that group. Otherwise it is Guid.Empty,
    /// covering nothing selected, the root, or a top-level subject.
    /// </summary>
    public void CreateSubjectOrGroup(bool pbIsItemGroup)
    {
      Logging.TraceEnterMethods(this, "");
      Guid voGroupID = System.Guid.Empty;
      SubjectsRecord voSR = base.GetActiveRecord();

      if (voSR != null)
      {
        if (voSR.IsGroup)
        {
          voGroupID = voSR.ID;
        }
        else if (moEventTree.SelectedNode.Parent.Tag != null)
        {
          voSR = (SubjectsRecord)moEventTree.SelectedNode.Parent.Tag;
          voGroupID = voSR.ID;
        }

        if (IsSubjectDeleted(voSR))
        {
          return;
        }
      }

      frmSubjectCUDialog voCUDlg = new frmSubjectCUDialog
      {
        IdParentGroup = voGroupID,
        IsGroup = pbIsItemGroup,
        StartPosition = FormStartPosition.CenterParent
      };

      // Names of all existing records feed GetNextFileNumber, whose int result the create dialog
      // receives along with the default name.
      List<string> voNames = new List<string>();
      foreach (SubjectsRecord moS in GetAllRecords())
      {
        voNames.Add(moS.Name);
      }
      int vsNewname;
      if (pbIsItemGroup)
      {
        vsNewname = AMEngine.Helper.StringFunctions.GetNextFileNumber(
          voNames, LanguageHandler.AllText.Specials.T_NewGroupDefaultName, true);
      }
      else
      {
        vsNewname = AMEngine.Helper.StringFunctions.GetNextFileNumber(
          voNames, LanguageHandler.AllText.Specials.T_NewSubjectDefaultName, true);
      }

      if (voCUDlg.ShowDialogCreate(moAMEngine, vsNewname, moFrmMain) == DialogResult.OK)
      {
        // Checked again because the record may have been deleted while the dialog was open.
        if ((voSR != null) && IsSubjectDeleted(voSR))
        {
          return;
        }
        Cursor.Current = Cursors.WaitCursor;

        moAMEngine.DAOCreateSubject(voCUDlg.SubjectOrGroupName, voCUDlg.SubjectOrGroupDescription,
          voGroupID, pbIsItemGroup);

        // Rebuilds the tree and selects the new node by its name under voGroupID.
        this.ReloadSubjectsData(
          voCUDlg.SubjectOrGroupName, voGroupID);
      } // if
      // Runs also when the dialog was cancelled, resetting the cursor.
      Cursor.Current = Cursors.Default;

      Logging.TraceLeaveMethods(this, "");
    }

    /// <summary>
    /// Returns true only when the name changed and at least one assessment referencing the subject
    /// was rewritten. The double-click handler uses that result to raise SubjectEdited. The
    /// matching ResumeAssessmentsAutoRefresh is in that handler's finally block.
    /// </summary>
    public bool EditSubjectOrGroup()
    {
      Logging.TraceEnterMethods(this, "");

      bool vbUpdateAssList = false;

      if ((moEventTree.SelectedNode != null) &&
          (moEventTree.SelectedNode.Tag != null))
      {
        moFrmMain.SuspendAssessmentsAutoRefresh();
        SubjectsRecord voCurSubject = (SubjectsRecord)moEventTree.SelectedNode.Tag;
        if (!IsSubjectDeleted(voCurSubject))
        {
          // freshly read the record, in order to enable the ModifyDate check against a later changed record
          voCurSubject = moAMEngine.DAOReadSubject(voCurSubject.ID, true);
          // The fresh record replaces the node's stale Tag so later writes start from current
          // data.
          moEventTree.SelectedNode.Tag = voCurSubject;

          frmSubjectCUDialog voCUDlg = new frmSubjectCUDialog
          {
            SubjectOrGroupName = voCurSubject.Name,
            SubjectOrGroupDescription = voCurSubject.Description,
            StartPosition = FormStartPosition.CenterParent,
            IdParentGroup = voCurSubject.Parent,
            IdSubject = voCurSubject.ID,
            IsGroup = voCurSubject.IsGroup
          };

          // The lock is held for as long as the dialog is open, and the finally block releases it
          // on every path, including the early return below.
          moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Subject, voCurSubject.ID, 100, "");
          try
          {
            if (voCUDlg.ShowDialogEdit(moAMEngine, moFrmMain)
              == DialogResult.OK)
            {
              Cursor.Current = Cursors.WaitCursor;
              if (IsSubjectDeleted(voCurSubject))
              {
                return vbUpdateAssList;
              }
              // Assessments store the subject name as text, so a rename rewrites their Subject
              // field in one batch; a description-only change leaves them alone.
              if ((voCurSubject.Name ?? "") != (voCUDlg.SubjectOrGroupName ?? ""))
              {
                List<AssessmentsRecord> voAL =
                  GetSubjectAssessments(voCurSubject.ID);
                if (voAL.Count > 0)
                {
                  foreach (AssessmentsRecord voA in voAL)
                    voA.Subject = voCUDlg.SubjectOrGroupName;
                  vbUpdateAssList = true;
                  moAMEngine.DAOUpdateAssessments(voAL, true);
                }
              }
              voCurSubject.Name = voCUDlg.SubjectOrGroupName;
              voCurSubject.Description = voCUDlg.SubjectOrGroupDescription;
              moAMEngine.DAOUpdateSubjects(new List<SubjectsRecord>(new SubjectsRecord[] { voCurSubject }));
              moEventTree.SelectedNode.Tag = voCurSubject;
              Cursor.Current = Cursors.Default;
            } // if Dlg.ShowDialog
            // Redraws the selected node from its Tag, also after a cancelled dialog.
            RefreshSelectedTreeNode();
          }
          finally
          {
            moAMEngine.UnLock(AMEngine.Engine.LockTarget.Subject, voCurSubject.ID, "", false);
          }
        }
      }
      Logging.TraceLeaveMethods(this, "");
      return vbUpdateAssList;
    }


    /// <summary>
    /// After a Yes confirmation, selected nodes are copied to an array first because deleting
    /// removes nodes from the tree while the loop runs. Groups are emptied recursively first, and
    /// the group itself is deleted only if every descendant could be deleted.
    /// </summary>
    public void DeleteSelectedSubjectRecords()
    {
      Logging.TraceEnterMethods(this, "");

      if ((moEventTree.SelectedNodes.Count > 0) &&
        DevComponents.DotNetBar.MessageBoxEx.Show(moFrmMain,
        LanguageHandler.AllText.Messages.Questions.T_DeleteSelectedSubjectsYN,
        LanguageHandler.AllText.Labels.T_Delete,
        MessageBoxButtons.YesNo, MessageBoxIcon.Question)
          == DialogResult.Yes)
      {
        Cursor.Current = Cursors.WaitCursor;
        Node[] voNodeList = new Node[moEventTree.SelectedNodes.Count];
        moEventTree.SelectedNodes.CopyTo(voNodeList, 0);

        foreach (Node voNode in voNodeList.ToList())
        {
          // A node without a parent was already removed together with its deleted group.
          if ((voNode.Tag != null) && (voNode.Parent != null))
          {
            // Each record is locked on its own, around its own delete.
            moAMEngine.StartOrRefreshLock(AMEngine.Engine.LockTarget.Subject, ((SubjectsRecord)voNode.Tag).ID, 100, "");
            try
            {
              if (((SubjectsRecord)voNode.Tag).IsGroup)
              {
                if (DeleteGroupNode(voNode))
                {
                  DeleteSubjectRecord(voNode);
                }
              }
              else
              {
                DeleteSubjectRecord(voNode);
              }
            }
            finally
            {
              // Reads the ID from the Tag again; the Tag stays on the node after it is removed
              // from the tree.
              moAMEngine.UnLock(AMEngine.Engine.LockTarget.Subject, ((SubjectsRecord)voNode.Tag).ID, "", false);
            }
          }
        }
      }
      Logging.TraceLeaveMethods(this, "");
    }

    /// <summary>
    /// Deletes a group's children depth-first over a copy of Nodes, since each successful delete
    /// removes the node. Returns false if any descendant stayed. Example: group G with subject S1
    /// used by 2 assessments and unused S2: S2 is deleted, S1 stays after a message, false comes
    /// back and G is kept.
    /// </summary>
    private bool DeleteGroupNode(Node poGroupNode)
    {
      Logging.TraceEnterMethods(this, "");

      bool voResult = true;
      Node[] voSubNodeList = new Node[poGroupNode.Nodes.Count];
      poGroupNode.Nodes.CopyTo(voSubNodeList, 0);

      foreach (Node voNode in voSubNodeList.ToList())
      {
        if (((SubjectsRecord)voNode.Tag).IsGroup)
        {
          if (DeleteGroupNode(voNode))
          {
            // DeleteSubjectRecord never blocks a group, so a nested group is removed once its
            // subtree emptied.
            DeleteSubjectRecord(voNode);
          }
          else
          {
            voResult = false;
          }
        }
        else
        {
          if (!DeleteSubjectRecord(voNode))
          {
            voResult = false;
          }
        }
      }
      Logging.TraceLeaveMethods(this, "");

      return voResult;
    }

    /// <summary>
    /// Refuses only non-group subjects that still have assessments, reporting the usage count;
    /// groups and unused subjects are deleted through the DAO and their node is detached from its
    /// parent. Returns whether the delete happened.
    /// </summary>
    private bool DeleteSubjectRecord(Node poNode)
    {
      Logging.TraceEnterMethods(this, "");
      bool voResult = false;
      SubjectsRecord voSR = (SubjectsRecord)poNode.Tag;
      bool DeleteSubject = true;

      int vsUsageCount = GetSubjectAssessments(voSR.ID).Count;
      if (!voSR.IsGroup && (vsUsageCount > 0))
      {
        // Normal cursor while the message box waits for the user.
        Cursor.Current = Cursors.Default;
        string message = string.Format(LanguageHandler.AllText.Messages.Informations.T3_DeleteSubjectInUse,
          voSR.Name,
          vsUsageCount.ToString(),
          Environment.NewLine);
        moFrmMain.InfoMsgDialog(moFrmMain, message);
        DeleteSubject = false;
      }
      Cursor.Current = Cursors.WaitCursor;
      if (DeleteSubject)
      {
        moAMEngine.DAODeleteSubjects(new List<SubjectsRecord>(){voSR});
        voResult = true;
        poNode.Parent.Nodes.Remove(poNode);

      }
      Cursor.Current = Cursors.WaitCursor;
      Logging.TraceLeaveMethods(this, "");
      return voResult;
    }

    /// <summary>
    /// Reads assessments whose subject column equals the given ID; with a single condition, adding
    /// it to OrConditions acts as a plain filter.
    /// </summary>
    private List<AssessmentsRecord> GetSubjectAssessments(Guid poSubjectID)
    {
      Logging.TraceEnterMethods(this, "");
      Query voQuery = new Query();
      WhereCondition voWhereCond = new WhereCondition("id_gegenstand", ConditionOperators.Equal, poSubjectID);
      voQuery.OrConditions.Add(voWhereCond);

      Logging.TraceLeaveMethods(this, "");
      return moAMEngine.DAOReadAssessments(voQuery);
    }


    /// <summary>
    /// Raised after a double-click edit whose rename updated assessments.
    /// </summary>
    public delegate void SubjectEditedEventHandler();
    public event SubjectEditedEventHandler SubjectEdited;

    /// <summary>
    /// Double-click runs an edit of the selected node. Exceptions whose message starts with "INF_"
    /// are logged at info level without the prefix and shown as an error dialog; every other
    /// exception goes to the form's exception handler.
    /// </summary>
    private void moEventTree_MouseDoubleClick(object sender, MouseEventArgs e)
    {
      Logging.TraceEnterMethods(this, "");
      try
      {
        moFrmMain.SuspendAssessmentsAutoRefresh();
        if (EditSubjectOrGroup())
        {
          this.SubjectEdited?.Invoke();
        }
      }
      catch (Exception voErr)
      {
        if (voErr.Message.Substring(0, 4).ToUpper() == "INF_")
        {
          moLogger.Info("advSubjectsTree_MouseDoubleClick: {0}", voErr.Message.Substring(4));
          moFrmMain.ErrorMsgDialog(moFrmMain, voErr.Message);
        }
        else
        {
          moLogger.Error(voErr, "advSubjectsTree_MouseDoubleClick: {0}", voErr);
          moFrmMain.HandleException(moFrmMain, voErr, false);
        }
      }
      finally
      {
        // Resumes the auto-refresh suspended here and again inside EditSubjectOrGroup, on every
        // path.
        Cursor.Current = Cursors.Default;
        moFrmMain.ResumeAssessmentsAutoRefresh();
      }
      Logging.TraceLeaveMethods(this, "");
    }

    /// <summary>
    /// Starts from no drop and allows a move only onto the root or onto a group node. Subjects may
    /// always move there. A group may move only if the engine counts no same-named sibling under
    /// the target, comparing the name with trailing spaces trimmed. One such conflict forces None
    /// through the break, so the whole multi-node drag is refused.
    /// </summary>
    private void moEventTree_NodeDragFeedback(object sender, TreeDragFeedbackEventArgs e)
    {
      Logging.TraceEnterMethods(this, "");
      try
      {
        // default is no drop at all
        e.Effect = DragDropEffects.None;
        if (e.ParentNode != null)
        {
          // The root target stands for top-level, so Guid.Empty is passed as the parent for the
          // sibling check.
          if (e.ParentNode.Tag == null)
          {
            // Assumes the feedback args are the multi-node kind carrying DragNodes.
            foreach (Node voNode in ((MultiNodeTreeDragFeedbackEventArgs)e).DragNodes)
            {
              SubjectsRecord voSR = (SubjectsRecord)voNode.Tag;
              if (voSR.IsGroup)
              {
                if (moAMEngine.GetSubjectsGroupTreeSibling(
                      voSR.Name.TrimEnd(), Guid.Empty) == 0)
                {
                  e.Effect = DragDropEffects.Move;
                }
                else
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
            if (e.ParentNode.Tag.GetType() == typeof(SubjectsRecord))
          {
            SubjectsRecord voParentSR = (SubjectsRecord)e.ParentNode.Tag;
            if (voParentSR.IsGroup)
            {
              foreach (Node voNode in ((MultiNodeTreeDragFeedbackEventArgs)e).DragNodes)
              {
                SubjectsRecord voSR = (SubjectsRecord)voNode.Tag;
                if (voSR.IsGroup)
                {
                  if (moAMEngine.GetSubjectsGroupTreeSibling(
                        voSR.Name.TrimEnd(), voParentSR.ID) == 0)
                  {
                    e.Effect = DragDropEffects.Move;
                  }
                  else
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
      catch (Exception voErr)
      {
        moLogger.Error(voErr, "advSubjectsTree_NodeDragFeedback: {0}", voErr);
        moFrmMain.HandleException(moFrmMain, voErr, false);
      }
      Logging.TraceLeaveMethods(this, "");
    }

    /// <summary>
    /// Checks only user drops; moves done by code pass eTreeAction.Code and skip it. Cancels the
    /// drop if the target group has been deleted meanwhile. The root target has a null Tag and is
    /// never cancelled.
    /// </summary>
    private void moEventTree_BeforeNodeDrop(object sender, TreeDragDropEventArgs e)
    {
      Logging.TraceEnterMethods(this, "");
      try
      {
        if (e.Action != eTreeAction.Code)
        {
          if ((e.NewParentNode.Tag != null) &&
            (moAMEngine.DAOReadSubject(((SubjectsRecord)e.NewParentNode.Tag).ID, true) == null))
          {
            string message = string.Format(LanguageHandler.AllText.Messages.Informations.T1_DragDropTargetElementIsDeleted,
              Environment.NewLine + Environment.NewLine);
            moFrmMain.InfoMsgDialog(moFrmMain, message);
            e.Cancel = true;
          }
        }
      }
      catch (Exception voErr)
      {
        moLogger.Error(voErr, "advSubjectsTree_BeforeNodeDrop: {0}", voErr);
        moFrmMain.HandleException(moFrmMain, voErr, false);
      }
      Logging.TraceLeaveMethods(this, "");
    }


    /// <summary>
    /// Handles user drops only. Each moved record still present is re-read and given the target's
    /// ID as Parent, or Guid.Empty for the root. All of them are then saved in one update.
    /// Afterwards the moved nodes are taken out and reinserted in sorted order: groups first, then
    /// subjects, each alphabetically by lower-cased text.
    /// </summary>
    private void moEventTree_AfterNodeDrop(object sender, TreeDragDropEventArgs e)
    {
      Logging.TraceEnterMethods(this, "");
      try
      {
        if (e.Action != eTreeAction.Code)
        {
          List<SubjectsRecord> voAL =
            new List<SubjectsRecord>();
          foreach (Node voNode in e.Nodes)
          {
            SubjectsRecord voSR = (SubjectsRecord)voNode.Tag;
            // Skips records deleted meanwhile without a message; that call also rebuilds the tree.
            if (IsSubjectDeleted(voSR, false))
              continue;
            // freshly read the record, in order to enable the ModifyDate check against a later changed record
            voSR = moAMEngine.DAOReadSubject(voSR.ID, true);
            voNode.Tag = voSR;
            if (e.NewParentNode.Tag == null)
            {
              voSR.Parent = System.Guid.Empty;
            }
            else
            {
              voSR.Parent = ((SubjectsRecord)e.NewParentNode.Tag).ID;
            }
            voAL.Add(voSR);
          }
          moAMEngine.DAOUpdateSubjects(voAL);

          int vsIndex = 0;
          foreach (Node voNode in e.Nodes)
          {
            // Taken out first so the position scan compares each node only against the other
            // children and the ones already reinserted.
            e.NewParentNode.Nodes.Remove(voNode);
          }
          foreach (Node voNode in e.Nodes)
          {
            // Counts the siblings this node must follow. Example: siblings [GroupA, GroupC, b, d];
            // group "GroupB" passes GroupA and stops at GroupC, index 1; subject "c" passes both
            // groups and "b", stops at "d", index 3.
            vsIndex = 0;
            foreach (Node voNodeSibling in e.NewParentNode.Nodes)
            {
              if (((SubjectsRecord)voNode.Tag).IsGroup)
              {
                if (((SubjectsRecord)voNodeSibling.Tag).IsGroup)
                {
                  if (string.Compare(voNode.Text.ToLower(), voNodeSibling.Text.ToLower()) > 0)
                  {
                    vsIndex += 1;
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
                if (((SubjectsRecord)voNodeSibling.Tag).IsGroup)
                {
                  vsIndex += 1;
                }
                else
                {
                  if (string.Compare(voNode.Text.ToLower(), voNodeSibling.Text.ToLower()) > 0)
                  {
                    vsIndex += 1;
                  }
                  else
                  {
                    break;
                  }
                }
              }
            }
            // An index equal to the child count means the node goes last.
            if (vsIndex > (e.NewParentNode.Nodes.Count - 1))
            {
              e.NewParentNode.Nodes.Add(voNode, eTreeAction.Code);
            }
            else
            {
              e.NewParentNode.Nodes.Insert(vsIndex, voNode, eTreeAction.Code);
            }
          }
          // Selects the dragged node with the Code action so the selection change is marked as
          // programmatic.
          moEventTree.SelectNode(e.Node, eTreeAction.Code);
        }
      }
      catch (Exception voErr)
      {
        moLogger.Error(voErr, "advSubjectsTree_AfterNodeInsert: {0}", voErr);
        moFrmMain.HandleException(moFrmMain, voErr, false);
      }
    }

  }
}
