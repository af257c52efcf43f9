/*
 * Collects the adaption paragraphs of a document tree that are not deleted, together with their
 * position, and merges them into a target datastore and document tree. Existing items are merged
 * into their declaration node. Unlike the other series here, missing items are created as new
 * nodes rather than reported as not found.
 */
using System;
using System.Xml.Serialization;
using AuditData.TreeNodes.Branches;
using AuditData.DatastoreItems.Branches;
using AuditData.TreeNodes;
using AuditData.Handler;
using AuditData.Merge.Actions;
using AuditData.DatastoreItems;
using AuditData.Merge;
using NLog;
using auditDAO.Records;

namespace AuditData.Merge.Series
{
    public sealed class AdaptionNodeSeries : BaseSeries
    {




        /// <summary>
        /// Depth-first walk that visits a node before its children, so actions are added in
        /// document order.
        /// </summary>
        private void fillNodesRec(BaseNode poCurrentNode, Datastore poDatastoreHandler, DocumentTree poDocumentTreeHandler)
        {

            if (poCurrentNode is AdaptionParagraphNode)
            {
                AdaptionParagraphItem poItem = ((AdaptionParagraphNode)poCurrentNode).Item;
                poDatastoreHandler.GetItemByKey(poItem.Key);
                if(!poItem.DeletedState)
                {
                    // The recorded position is the index of the declaration node among its
                    // parent's children, together with the parent's key. The declaration node must
                    // have a parent, or reading ParentNode.Nodes throws.
                    Actions.Add(new AdaptionNodeAction()
                    {
                        Item = poCurrentNode.Item,
                        Node = poCurrentNode,
                        IndexPosition = poItem.DeclarationNode.ParentNode.Nodes.IndexOf(poItem.DeclarationNode),
                        ParentKey = poItem.DeclarationNode.ParentNode.Key
                    });
                }
            }

            // Recursion descends only through branch nodes, so other nodes end the walk.
            if (poCurrentNode is BaseBranchNode)
            {
                foreach (BaseNode poChild in ((BaseBranchNode)poCurrentNode).Nodes)
                {
                    fillNodesRec(poChild, poDatastoreHandler, poDocumentTreeHandler);
                }
            }

        }

        public override void Fill(TemplatesRecord poTemplateRecord, Datastore poDatastoreHandler, ClassTree poClasstreeHandler, DocumentTree poDocumentTreeHandler, DialogTree poDialogTreeHandler)
        {

            TemplateRecord = poTemplateRecord;
            // The walk starts from the document tree's root node; the class tree and dialog tree
            // handlers are not used.
            fillNodesRec(poDocumentTreeHandler.RootNode, poDatastoreHandler, poDocumentTreeHandler);
   }

        public override MergeResult Merge(Datastore poDatastoreHandler, ClassTree poClasstreeHandler, DocumentTree poDocumentTreeHandler, DialogTree poDialogTreeHandler, string psMergeWinUser, int piMergeOptions)
        {

            MergeResult poRet = null;

            moLogger.Info("Merge Adaptions. Options=" + piMergeOptions);

            poRet = new MergeResult();
            poRet.JobDate = System.DateTime.Now;

            foreach (AdaptionNodeAction poAction in Actions)
            {

                BaseItem poExistingItem = poDatastoreHandler.GetItemByKey(poAction.Item.Key);

                if (poExistingItem != null)
                {
                    poAction.MergeTo(poExistingItem.DeclarationNode, psMergeWinUser, piMergeOptions, poRet);
                }
                else
                {
                    // For a key absent from the target, CreateAsNewNode receives the target
                    // datastore and document tree.
                    poAction.CreateAsNewNode(poDatastoreHandler, poDocumentTreeHandler, psMergeWinUser, piMergeOptions, poRet);
                }
            }

            return poRet;
        }

        #region "Constructors"
        public AdaptionNodeSeries() { }
        #endregion

        private static NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();
    }
}
