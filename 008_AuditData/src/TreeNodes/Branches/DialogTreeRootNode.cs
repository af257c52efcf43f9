/*
 * Root of the dialog tree, which refuses document building and lists the node types allowed
 * directly under it. It also builds a readable path from the texts of the segments that enclose a
 * given node.
 */
using AuditData.Handler;
using AuditData.TreeNodes.ClassElements;
using lanneTec.Document;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using System;
using System.Collections.Generic;
using NLog;
using AuditData.TreeNodes.Contents;

namespace AuditData.TreeNodes.Branches
{
    [Serializable()]
    public sealed class DialogTreeRootNode : BaseTreeRootNode
    {
        [NonSerialized()]
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        public DialogTreeRootNode() : base()
        {
        }

        public DialogTreeRootNode(BaseTree poTree) : base(poTree)
        {
        }

        /// <summary>
        /// Always throws, so a document build must not descend into the dialog tree.
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
            // Nothing
            throw new System.Exception("Kein DOM-Element!");
        }


        public override Type GetItemType()
        {
            return typeof(DatastoreItems.Branches.DialogRootItem);
        }

        internal override void SetItemReferenceHandler(System.Guid poItemKey, Handler.Datastore poDS, bool bAddNodeReference = true)
        {
            base.SetItemReferenceHandler<DatastoreItems.Branches.DialogRootItem>(poItemKey, poDS, bAddNodeReference);
        }

        /// <summary>
        /// Direct children may be segments, screens, annotations, IfNode, ElseNode and TocNode,
        /// matched by exact type. Otherwise the node returned by GetRealTreeParentNode decides.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            BaseNode oRealTreeParentNode = GetRealTreeParentNode();
            if (oRealTreeParentNode.Equals(this))
            {
                if (poNodeType == typeof(SegmentNode))
                    return true;
                if (poNodeType == typeof(ScreenNode))
                    return true;
                if (poNodeType == typeof(AnnotationNode))
                    return true;
                if (poNodeType == typeof(IfNode))
                    return true;
                if (poNodeType == typeof(ElseNode))
                    return true;
                if (poNodeType == typeof(TocNode))
                    return true;
                return false;
            }
            else
            {
                return oRealTreeParentNode.AppendAllowed(poNodeType);
            }
        }

        /// <summary>
        /// Returns an empty string for a null node or for one with no enclosing SegmentNode.
        /// Otherwise it starts with the nearest segment's text and prepends each further enclosing
        /// segment's text with "|". A node in segment "Details" inside segment "Intro" yields
        /// "Intro|Details".
        /// </summary>
        public string GetTreePath(BaseNode poADNode)
        {
            string dummy = "";
            ValbeTo.Logging.TraceEnterMethods();

            if (poADNode != null)
            {
                var loParentNode = poADNode.FindParentTypeNode(typeof(SegmentNode));
                if (loParentNode != null)
                {
                    dummy = ((SegmentNode)loParentNode).Item.Text;
                    // Restparent bis Root-Knoten
                    while (true)
                    {
                        // Searching from the current segment's parent moves the search one step
                        // upward each pass. The loop ends when no further segment is found.
                        SegmentNode param = loParentNode.ParentNode.GetParentByType<SegmentNode>();
                        if (param == null)
                            break;
                        loParentNode = param;
                        dummy = param.Item.Text + "|" + dummy;
                    }
                }
            }

            ValbeTo.Logging.TraceLeaveMethods();
            return dummy;
        }


        /// <summary>
        /// Typed view of the base item; the cast throws if a different item type is stored.
        /// </summary>
        public new DatastoreItems.Branches.DialogRootItem Item
        {
            get { return (DatastoreItems.Branches.DialogRootItem)base.Item; }
        }

        protected override NLog.Logger moLogger
        {
            get { return _moLogger; }
        }
    }
}
