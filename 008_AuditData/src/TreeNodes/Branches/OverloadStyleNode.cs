/*
 * Branch node tied to an OverloadStyleItem that produces no document output and accepts no
 * children of its own.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using lanneTec.Document;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using lanneTec.Document.Generators.Attributes;
using lanneTec.Document.Renderers;
using System;
using System.Collections.Generic;
using NLog;

namespace AuditData.TreeNodes.Branches
{
    [Serializable()]
    public sealed class OverloadStyleNode : BaseBranchNode
    {
        [NonSerialized()]
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Internal, so only code in this assembly can create the node.
        /// </summary>
        internal OverloadStyleNode()
        {
        }

        /// <summary>
        /// The body is empty, so a document build over this node adds nothing and does not visit
        /// its children.
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
        }


        public override Type GetItemType()
        {
            return typeof(OverloadStyleItem);
        }

        internal override void SetItemReferenceHandler(System.Guid poItemKey, Handler.Datastore poDS, bool bAddNodeReference = true)
        {
            base.SetItemReferenceHandler<OverloadStyleItem>(poItemKey, poDS, bAddNodeReference);
        }

        /// <summary>
        /// Returns false when the node is its own real parent, so nothing can be appended to it
        /// directly. Otherwise the node from GetRealTreeParentNode decides.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            BaseNode oRealTreeParentNode = GetRealTreeParentNode();
            if (oRealTreeParentNode.Equals(this))
            {
                return false;
            }
            else
            {
                return oRealTreeParentNode.AppendAllowed(poNodeType);
            }
        }


        /// <summary>
        /// Typed view of the base item; the cast throws if a different item type is stored.
        /// </summary>
        public new OverloadStyleItem Item
        {
            get { return (OverloadStyleItem)base.Item; }
        }

        protected override NLog.Logger moLogger
        {
            get { return _moLogger; }
        }
    }
}
