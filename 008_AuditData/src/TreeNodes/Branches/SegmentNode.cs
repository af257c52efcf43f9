/*
 * Branch node for a segment of the dialog tree. Segments can nest, and GetOrdinalNumber derives a
 * dotted number such as 2.5.1 from the node's place among segments and from the segments that
 * enclose it.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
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
    public sealed class SegmentNode : BaseBranchNode
    {
        [NonSerialized()]
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        internal SegmentNode()
        {
        }

        /// <summary>
        /// Always throws, so a document build must not reach a segment node.
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
            throw new System.Exception("Kein DOM-Element!");
        }

        /// <summary>
        /// Counts from 1 through the segments that GetFirstChildNodesByTypeRecursivly lists under
        /// the enclosing segment, or under RootNode when there is none, until it meets this node.
        /// It then appends psPostfix after a dot; a null or empty postfix adds no dot. Example: the
        /// third segment below the second top-level segment gives "3" at its own level, and the
        /// parent call GetOrdinalNumber("3") turns that into "2.3".
        /// </summary>
        public string GetOrdinalNumber(string psPostfix)
        {
            // liefert z.B. 2.5.1 oder 9.3
            // Zuerst die Gesamt-Segmente con dem root holen
            BaseBranchNode oBaseParentNode = (BaseBranchNode)FindParentTypeNode(typeof(SegmentNode));
            // Wenn nicht vorhande, RootNode nehmen
            if (oBaseParentNode == null)
                oBaseParentNode = RootNode;

            // Nummerierung anhand der Reihenfolge im Tree
            int i = 1;
            // Alle verschachtelten Segmente holen (die z.B. in die Segmente unter DocumentRootNode geschachtelt sind)
            foreach (SegmentNode oDocNode in oBaseParentNode.GetFirstChildNodesByTypeRecursivly<SegmentNode>(false))
            {
                // Stop bei Index
                if (oDocNode.Equals(this))
                    break;
                // Runs only for segments listed before this node, so the number is one more than
                // the count of preceding segments. If this node is not in the list, the count ends
                // one past the list length.
                i += 1;
            }

            // + 1 wegen Indizierung
            string lsPost = i.ToString() + Convert.ToString(string.IsNullOrEmpty(psPostfix) ? "" : ".") + psPostfix;

            // The enclosing segment is looked up from ParentNode. The recursion stops at the
            // outermost segment, where none is found.
            SegmentNode oParentSegmentNode = ParentNode.GetParentByType<SegmentNode>();

            if (oParentSegmentNode != null)
            {
                // vorhandene Segmente
                lsPost = oParentSegmentNode.GetOrdinalNumber(lsPost);
            }

            return lsPost;
        }


        public override Type GetItemType()
        {
            return typeof(SegmentItem);
        }

        internal override void SetItemReferenceHandler(System.Guid poItemKey, Handler.Datastore poDS, bool bAddNodeReference = true)
        {
            base.SetItemReferenceHandler<SegmentItem>(poItemKey, poDS, bAddNodeReference);
        }

        /// <summary>
        /// At its own level a segment accepts nested segments, screens, PropertyOverloadTextNode,
        /// annotations, IfNode and ElseNode by exact type. Otherwise the result of
        /// GetRealTreeParentNode decides.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            BaseNode oRealTreeParentNode = GetRealTreeParentNode();
            if (oRealTreeParentNode.Equals(this))
            {

                // Wenn zuoberst, erlaube Segment, Screens
                if (poNodeType == typeof(SegmentNode))
                    return true;
                if (poNodeType == typeof(ScreenNode))
                    return true;
                if (poNodeType == typeof(PropertyOverloadTextNode))
                    return true;
                if (poNodeType == typeof(AnnotationNode))
                    return true;
                if (poNodeType == typeof(IfNode))
                    return true;
                if (poNodeType == typeof(ElseNode))
                    return true;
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
        public new SegmentItem Item
        {
            get { return (SegmentItem)base.Item; }
        }

        protected override NLog.Logger moLogger
        {
            get { return _moLogger; }
        }
    }
}
