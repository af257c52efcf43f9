/*
 * Root of the document tree. Unlike the class, dialog, parameter and result roots, it builds
 * output, by handing the build down to its branch children in order. It also decides which node
 * types may be placed directly under it.
 */
using AuditData.Handler;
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
    public sealed class DocumentTreeRootNode : BaseTreeRootNode
    {
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        public DocumentTreeRootNode() : base()
        {
        }

        public DocumentTreeRootNode(BaseTree poTree) : base(poTree)
        {
        }

        /// <summary>
        /// Only branch children are built, in child order, each writing into the same container and
        /// block that were passed in. Content nodes placed directly under the root are skipped.
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
            foreach (var loOneNode in Nodes)
            {
                if (loOneNode is BaseBranchNode)
                {
                    ((BaseBranchNode)loOneNode).BuildDOM(pbIgnoreSwitches, poDOM, poParentStructureContainer, poBlock, pbBuildClassElementsAsTextReferences, poMarkupNodes);
                }
            }
        }

        /// <summary>
        /// The type returned here matches the generic argument used by SetItemReferenceHandler
        /// below.
        /// </summary>
        public override Type GetItemType()
        {
            return typeof(DatastoreItems.Branches.DocumentRootItem);
        }

        internal override void SetItemReferenceHandler(System.Guid poItemKey, Handler.Datastore poDS, bool bAddNodeReference = true)
        {
            base.SetItemReferenceHandler<DatastoreItems.Branches.DocumentRootItem>(poItemKey, poDS, bAddNodeReference);
        }

        /// <summary>
        /// Accepted direct children are ChapterNode, AnnotationNode, StructurePositionMarkerNode,
        /// AdaptionParagraphNode, IfNode, ElseNode, TocNode, TofNode and SectionNode, by exact
        /// type. When GetRealTreeParentNode yields another node, that node's rules apply.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            BaseNode oRealTreeParentNode = GetRealTreeParentNode();
            if (oRealTreeParentNode.Equals(this))
            {
                if (poNodeType == typeof(ChapterNode))
                    return true;
                if (poNodeType == typeof(AnnotationNode))
                    return true;
                if (poNodeType == typeof(StructurePositionMarkerNode))
                    return true;
                if (poNodeType == typeof(AdaptionParagraphNode))
                    return true;
                if (poNodeType == typeof(IfNode))
                    return true;
                if (poNodeType == typeof(ElseNode))
                    return true;
                if (poNodeType == typeof(TocNode))
                    return true;
                if (poNodeType == typeof(TofNode))
                    return true;
                if (poNodeType == typeof(SectionNode))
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
        public new DatastoreItems.Branches.DocumentRootItem Item
        {
            get { return (DatastoreItems.Branches.DocumentRootItem)base.Item; }
        }

        protected override NLog.Logger moLogger
        {
            get { return _moLogger; }
        }
    }
}
