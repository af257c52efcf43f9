/*
 * Root of the result tree, which refuses document building and refuses every child type.
 */
using AuditData.Handler;
using lanneTec.Document;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using System;
using System.Collections.Generic;
using NLog;

namespace AuditData.TreeNodes.Branches
{
    [Serializable()]
    public sealed class ResultTreeRootNode : BaseTreeRootNode
    {
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        public ResultTreeRootNode() : base()
        {
        }

        public ResultTreeRootNode(BaseTree poTree) : base(poTree)
        {
        }

        /// <summary>
        /// Always throws, so a document build must not enter the result tree.
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
            // Nothing
            throw new System.Exception("Kein DOM-Element!");
        }


        /// <summary>
        /// Reports ResultRootItem as its item type, matching the reference handler below, which is typed
        /// for ResultRootItem.
        /// </summary>
        public override Type GetItemType()
        {
            return typeof(DatastoreItems.Branches.ResultRootItem);
        }

        internal override void SetItemReferenceHandler(System.Guid poItemKey, Handler.Datastore poDS, bool bAddNodeReference = true)
        {
            base.SetItemReferenceHandler<DatastoreItems.Branches.ResultRootItem>(poItemKey, poDS, bAddNodeReference);
        }

        /// <summary>
        /// Returns false for every type without consulting GetRealTreeParentNode, so no node can be
        /// appended under this root through this check.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            return false;
        }

        protected override NLog.Logger moLogger
        {
            get { return _moLogger; }
        }
    }
}
