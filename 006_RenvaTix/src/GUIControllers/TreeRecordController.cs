/*
 * Base controller that shows records of type T in an AdvTree. Record rows keep their record in the
 * node Tag, and each column header keeps a FieldInfo in its Tag. The constructor binds the tree
 * through the moTree setter, which hooks the key and expand/collapse handlers, and then lets the
 * subclass build its controls. Later calls read the selected record, rewrite cell text from record
 * fields by reflection, and save or restore column widths in DynamicSettings. Every event handler
 * logs its exceptions and passes them to the main form.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Windows.Forms;
using auditDAO.Records;
using DevComponents.AdvTree;
using ValbeTo;
using RenviVik;
using Logging = RenviVik.Logging;
using RenvaTix.GUI.ControlHandler.Controllers;
using static PritaNex.IconHandler;
using System.Drawing;
using NLog;
using ColumnHeader = DevComponents.AdvTree.ColumnHeader;

namespace RenvaTix.GUIControllers
{
    public abstract class TreeRecordController<T> : AbstractController where T : Record
    {
		#region private members
		/// <summary>
		/// Backing field for moTree; assign it only through the property so the event handlers
		/// follow the tree.
		/// </summary>
		private AdvTree _moTree;
		private readonly NLog.Logger _Logger = NLog.LogManager.GetCurrentClassLogger();
        #endregion
        
		#region abstract members

		protected override NLog.Logger moLogger => _Logger;
        protected abstract List<T> GetAllRecords();
        protected abstract void SetupControls();
        protected abstract void buildAdvTree(List<T> poRecordList);
        protected abstract void ExpandAllGroupNodes(Node poNode);
		#endregion

        #region Public Members

        public override Image GetEntityImage(ImageSizes Size)
        {
			return null;
		}
		public override string GetEntityName()
		{
			return null;
		}
        protected virtual AdvTree moTree
        {
            // Synchronized locks on this instance. The setter unhooks the old tree before hooking
            // the new one, so reassigning the same tree still leaves exactly one subscription per
            // event.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _moTree;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (this._moTree != null)
                {
					this._moTree.KeyUp -= this.moEventTree_KeyUp;	
                    this._moTree.AfterCollapse -= this.moEventTree_AfterCollapse;
                    this._moTree.AfterExpand -= this.moEventTree_AfterExpand;
				}
                // set event handler if control is set
                this._moTree = value;
                if (this._moTree != null)
                {
					this._moTree.KeyUp += this.moEventTree_KeyUp;
                    this._moTree.AfterCollapse += this.moEventTree_AfterCollapse;
                    this._moTree.AfterExpand += this.moEventTree_AfterExpand;
                }
            }
        }

		#endregion

		
		#region Constructors and destructors

		/// <summary>
		/// The tree and main form are stored before SetupControls runs, so subclass setup can
		/// already use both.
		/// </summary>
		public TreeRecordController(AMEngine.Engine poAMEngine, AdvTree poAdvTree, RenvaTix.frmMain poFrmMain)
			: base(poAMEngine)
		{
            Logging.TraceEnterMethods(this);
            moTree = poAdvTree;
            moFrmMain = poFrmMain;
            SetupControls();
            Logging.TraceLeaveMethods(this);
		}
		#endregion
		#region Methods
		/// <summary>
		/// Returns default(T) when nothing is selected or the selected node has no Tag. A Tag that
		/// is not a T makes the cast throw.
		/// </summary>
		public T GetActiveRecord()
		{
            Logging.TraceEnterMethods(this);
            T loRet = default(T);
            if (moTree.SelectedNode != null)
            {
                if (moTree.SelectedNode.Tag != null)
                {
                    loRet = (T)moTree.SelectedNode.Tag;
                }
            }
            Logging.TraceLeaveMethods(this);
            return loRet;
		}
		/// <summary>
		/// Clearing SelectedNodes first leaves only this node selected. With no selection the first
		/// root node is shown and selected, and an empty tree is left alone.
		/// </summary>
		public void SelectTreeNode()
        {
            Logging.TraceEnterMethods(this);
            Node loNode = default(Node);
            if (moTree.SelectedNode != null)
            {
				loNode = moTree.SelectedNode;
                moTree.SelectedNodes.Clear();
                moTree.SelectNode(loNode, eTreeAction.Code);
            }
            else
            {
                if (moTree.Nodes.Count >= 1)
                {
                    moTree.Nodes[0].EnsureVisible();
                    moTree.SelectNode(moTree.Nodes[0], eTreeAction.Code);
                }
            }
            Logging.TraceLeaveMethods(this);
		}
        /// <summary>
        /// Needs at least one root node, because Nodes[0] throws on an empty tree.
        /// </summary>
        protected virtual void SelectRootNode()
        {
            Logging.TraceEnterMethods(this);
            moTree.SelectNode(this.moTree.Nodes[0], eTreeAction.Code);
            Logging.TraceLeaveMethods(this);
        }
        /// <summary>
        /// Every column Tag must be a FieldInfo. Only fields declared exactly on the record's
        /// runtime type are written, and i advances on every column so cell i stays aligned with
        /// column i. Example: with columns [field of Sub, field of Base] and a Sub record, cell 0
        /// is rewritten and cell 1 keeps its text. Null values also leave the old text.
        /// </summary>
        protected virtual void UpdateTreeNodeByRecord(Node poNode)
        {
            Logging.TraceEnterMethods(this);
            T loRecord = (T)poNode.Tag;
            int i = 0;
            FieldInfo loFieldInfo = null;
            object loFieldValue;
            foreach (ColumnHeader loCol in moTree.Columns)
            {
                loFieldInfo = (FieldInfo)loCol.Tag;
                if (loRecord.GetType().Equals(loFieldInfo.DeclaringType))
                {
                    loFieldValue = loFieldInfo.GetValue(loRecord);

                    if (loFieldValue != null)
                    {
                        poNode.Cells[i].Text = loFieldValue.ToString();
                        poNode.Cells[i].Text = StringFunctions.TextCrop(poNode.Cells[i].Text, 1000, 6, true);
                    }
                }
                i++;
            }
            Logging.TraceLeaveMethods(this);
        }
        /// <summary>
        /// Group nodes without a Tag are skipped, since there is no record to read.
        /// </summary>
        public void RefreshSelectedTreeNode()
        {
            Logging.TraceEnterMethods(this);
            if (moTree.SelectedNode != null)
            {
                if (moTree.SelectedNode.Tag != null)
                {
                    UpdateTreeNodeByRecord(moTree.SelectedNode);
                }
            }
            Logging.TraceLeaveMethods(this);
        }
        public void RestoreTreeColSizes()
        {
            Logging.TraceEnterMethods(this);
            int lnI = 0;
            foreach(ColumnHeader loCol in moTree.Columns)
            {
                // The key is the tree name plus the column index, e.g. "tvMain_2" for the third
                // column of a tree named tvMain. Stored widths therefore follow column position,
                // not column identity.
                loCol.Width.Absolute = (int)moAMEngine.AppHandler.DynamicSettings.RestoreNumericValue(moTree.Name + "_" + lnI.ToString(),loCol.Width.Absolute);
                lnI += 1;
            }
            Logging.TraceLeaveMethods(this);
        }
        public void SaveTreeColSizes()
        {
            Logging.TraceEnterMethods(this);
            int lnI = 0;
            foreach (ColumnHeader loCol in moTree.Columns)
            {
                // Uses the same name_index keys that RestoreTreeColSizes reads back.
                moAMEngine.AppHandler.DynamicSettings.SetNumericValue(moTree.Name + "_" + lnI.ToString(), loCol.Width.Absolute);
                lnI += 1;
            }
            Logging.TraceLeaveMethods(this);
        }
		#endregion
		#region Event Handlers
		/// <summary>
		/// F9 collapses everything under the first root node, then reselects the node that was
		/// selected before and scrolls it into view.
		/// </summary>
		private void moEventTree_KeyUp(object sender, KeyEventArgs e)
		{
			Logging.TraceEnterMethods(this);
			try
			{
				if (e.KeyCode == Keys.F9 && moTree.SelectedNode != null)
				{
					var selectedNode = moTree.SelectedNode;
					if (selectedNode != null)
					{
						moTree.Nodes[0].CollapseAll();
						moTree.SelectedNode = selectedNode;
						selectedNode.EnsureVisible();
					}
				}
			}
			catch (Exception ex)
			{
				// The exception is logged and handed to the main form, not rethrown out of the
				// event.
				moLogger.Error(ex, "moEventTree_KeyUp: {0}", ex);
				moFrmMain.HandleException(moFrmMain, ex);
			}
			Logging.TraceLeaveMethods(this);
		}

		/// <summary>
		/// Reacts only to collapses made by the user, not by code. With Ctrl or Shift held, the
		/// whole subtree is collapsed as well.
		/// </summary>
		private void moEventTree_AfterCollapse(object sender, AdvTreeNodeEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                if (e.Action != eTreeAction.Code)
                {
                    if ((Control.ModifierKeys & Keys.Control) == Keys.Control | (Control.ModifierKeys & Keys.Shift) == Keys.Shift)
                    {
                        e.Node.CollapseAll();
                    }
                    e.Node.EnsureVisible();
                }
            }
            catch(Exception ex)
            {
                moLogger.Error(ex, "moEventTree_AfterCollapse: {0}", ex);
                moFrmMain.HandleException(moFrmMain, ex);
            }
            Logging.TraceLeaveMethods(this);
        }
        /// <summary>
        /// Ctrl expands the whole subtree with eTreeAction.Code, so the nested AfterExpand events
        /// skip this block instead of recursing. Shift hands off to the subclass's
        /// ExpandAllGroupNodes. If both keys are held, both run.
        /// </summary>
        private void moEventTree_AfterExpand(object sender, AdvTreeNodeEventArgs e)
        {
            Logging.TraceEnterMethods(this);
            try
            {
                if (e.Action != eTreeAction.Code)
                {
                    if ((Control.ModifierKeys & Keys.Control) == Keys.Control)
                    {
                        e.Node.ExpandAll(eTreeAction.Code);
                    }
                    if ((Control.ModifierKeys & Keys.Shift) == Keys.Shift)
                    {
						ExpandAllGroupNodes(e.Node);
						e.Node.EnsureVisible();
                    }
                }
            }
            catch (Exception ex)
            {
                moLogger.Error(ex, "moEventTree_AfterExpand: {0}", ex);
                moFrmMain.HandleException(moFrmMain, ex);
            }
            Logging.TraceLeaveMethods(this);
        }
		#endregion
    }
}
