/*
 * Branch node that marks a position in the document tree. When it holds no adaption paragraphs, it
 * leaves a link marker pointing back to this node's key, and only in DOCX output. Otherwise it
 * builds its children in its place.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using lanneTec.Document;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using System;
using System.Collections.Generic;
using NLog;
using System.Linq;
using AuditData.TreeNodes.Contents;
using lanneTec.Document.Renderers;
using lanneTec.Document.Elements;
using lanneTec.Elements;
using ValbeTo;
namespace AuditData.TreeNodes.Branches
{
    [Serializable()]
    public sealed class StructurePositionMarkerNode : BaseBranchNode
    {
        [NonSerialized()]
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        internal StructurePositionMarkerNode()
        {
        }

        /// <summary>
        /// A new paragraph block is created on every build. When children are present, it is handed
        /// to them as their block instead of poBlock.
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
            lanneTec.Document.Blocks.ParagraphBlock oBlock = new lanneTec.Document.Blocks.ParagraphBlock();
            var loAdaptionNodes = this.GetChildNodesByType<AdaptionParagraphNode>();
            // A null result and an empty sequence both count as having no adaption paragraphs.
            if (loAdaptionNodes == null || loAdaptionNodes.Count() == 0)
            {
                // With any other renderer, a node without adaption paragraphs produces no output.
                if (poDOM.TargetRenerer is GnosticeDOCXRenderer)
                {
                    // Im DOCX einen Marker hinterlassen (für Verlinkung zu editiertem Text
                    poParentStructureContainer.AddBlock(oBlock);
                    // The link text is a space followed by the item name, formatted with the
                    // position marker template from GlobalSettings. The URI embeds this node's
                    // Key, and the link color also comes from GlobalSettings.
                    lanneTec.Elements.URIReference loElement = new lanneTec.Elements.URIReference(" " + string.Format(GlobalSettings.DocumentBuilder.PositonMarkerRepresentationT1, this.Item.Name), new Uri("http://DocPositionNodeLink." + this.Key.ToString()), GlobalSettings.DocumentBuilder.ColorDocumentLink);
                    oBlock.AddElement(loElement);
                }
            }
            else
            {
                // Standardtext
                foreach (var loOneNode in Nodes)
                {
                    // Once any adaption paragraph exists, every branch and content child is built,
                    // not only the adaption nodes. Other node kinds are skipped.
                    if (loOneNode is BaseBranchNode)
                    {
                        ((BaseBranchNode)loOneNode).BuildDOM(pbIgnoreSwitches, poDOM, poParentStructureContainer, oBlock, pbBuildClassElementsAsTextReferences, poMarkupNodes);
                    }
                    else if (loOneNode is BaseContentNode)
                    {
                        ((BaseContentNode)loOneNode).BuildDOM(poDOM, oBlock, pbBuildClassElementsAsTextReferences, poMarkupNodes);
                    }
                }

            }
        }

        public override Type GetItemType()
        {
            return typeof(StructurePositionMarkerItem);
        }

        internal override void SetItemReferenceHandler(System.Guid poItemKey, Handler.Datastore poDS, bool bAddNodeReference = true)
        {
            base.SetItemReferenceHandler<StructurePositionMarkerItem>(poItemKey, poDS, bAddNodeReference);
        }

        /// <summary>
        /// Returns false when the node is its own real parent, so nothing can be appended to it
        /// directly. Otherwise the node from GetRealTreeParentNode decides.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            BaseNode oRealTreeParentNode = GetRealTreeParentNode();
            if (!oRealTreeParentNode.Equals(this))
            {
                return oRealTreeParentNode.AppendAllowed(poNodeType);
            }
            else
            {
                return false;
            }
        }

        public new StructurePositionMarkerItem Item
        {
            get { return (StructurePositionMarkerItem)base.Item; }
        }

        protected override NLog.Logger moLogger
        {
            get { return _moLogger; }
        }
    }
}
