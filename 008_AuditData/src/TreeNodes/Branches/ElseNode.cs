/*
 * Implements the else branch of an if/else chain among sibling nodes: its content is used only
 * when no earlier IfNode in the same chain evaluates to true. GetElseResult scans the earlier
 * siblings back to the previous ElseNode, which closes the prior chain. BuildDOM renders the
 * children when the else applies. When switches are ignored, it instead renders every child
 * between colored "[level.SONST]" and "[level.ENDE]" link markers, whose color shows the
 * evaluation. Appending is never allowed by the else itself; it defers to its real tree parent.
 */
using lanneTec.Document;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using lanneTec.Document.Elements;
using lanneTec.Elements;
using System;
using System.Collections.Generic;
using AuditData.DatastoreItems.Branches;
using AuditData.Serializer;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Contents;
using NLog;

namespace AuditData.TreeNodes.Branches
{
    [Serializable]
    public sealed class ElseNode : BaseBranchNode
    {
        [NonSerialized] private static Logger _moLogger = LogManager.GetCurrentClassLogger();

        #region constructor/destructor

        internal ElseNode()
        {
        }

        #endregion

        #region accessors

        /// <summary>
        /// Returns false as soon as an earlier IfNode of the chain has incomplete parameter
        /// variables or evaluates to true. Otherwise it returns true, which includes the case where
        /// there is no earlier IfNode at all.
        /// </summary>
        public bool GetElseResult()
        {
            bool blnIsTrue = false;

            blnIsTrue = true;

            BaseBranchNode loTreeParent = ParentNode;
            // Index of this node among its siblings. If the node is not found, the index equals
            // the number of siblings and every sibling is scanned.
            int liCounter = 0;
            foreach (BaseNode loNode in loTreeParent.Nodes)
            {
                if (loNode.Equals(this)) break;
                liCounter++;
            }
            // Walks backwards from the sibling just before this node. Siblings that are neither If
            // nor Else are skipped, and IfNodes without an Item are ignored. For siblings [If A,
            // Else X, If B, Else Y], Else Y checks only B because the scan stops at Else X, so Y
            // is used when B is false.
            for (int i = liCounter - 1; i >= 0; i--)
                if (loTreeParent.Nodes[i] is IfNode)
                {
                    IfNode loIfNode = (IfNode)loTreeParent.Nodes[i];
                    if (loIfNode.Item != null)
                    {
                        // An If whose parameters are not all set counts as undecided, and the else
                        // is then suppressed rather than taken.
                        if (!loIfNode.Item.IsParamVariablesCompleted())
                            return false;
                        if (loIfNode.Item.GetIfResult())
                            return false;
                    }
                }
                else if (loTreeParent.Nodes[i] is ElseNode)
                {
                    // A preceding ElseNode ends the previous chain, so the Ifs before it do not
                    // affect this else.
                    break;
                }
            return blnIsTrue;
        }


        #endregion

        #region protected members

        public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer,
            Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes,
            Type poADNodeStopType = null)
        {
            // With switches ignored, the else result does not decide whether content appears.
            // Markers are written and every child is built, so the whole conditional structure
            // stays visible.
            if (pbIgnoreSwitches)
            {
                bool blnCreateRefereceToEnd = false;
                bool blnAnyParagraph = false;
                int liTreeNodeLevel = GetNodeTypeTreeLevel();

                System.Drawing.Color loColor = ValbeTo.GlobalSettings.DocumentBuilder.ColorFalseSwitches;
                // The true color is used only when the chain is active for this node and the else
                // would apply; in every other case the false color is used.
                if (IsIfChainActiveForNode() && GetElseResult())
                    loColor = ValbeTo.GlobalSettings.DocumentBuilder.ColorTrueSwitches;

                // The opening marker's place depends on the current block. It goes inline into a
                // paragraph, into a new row and cell of a table, or into a new cell of a row. With
                // no block, it becomes its own paragraph in the parent container.
                if (poBlock != null)
                {
                    if (poBlock is ParagraphBlock)
                    {
                        var loParagraphBlock = (ParagraphBlock)poBlock;
                        loParagraphBlock.AddElement(new URIReference("[" + liTreeNodeLevel + ".SONST]",
                            new Uri($"http://DocNodeLink.{Key}"), loColor));
                        // In a paragraph, the end marker is later appended to the same paragraph.
                        blnCreateRefereceToEnd = true;
                        blnAnyParagraph = true;
                    }
                    else if (poBlock is TableBlock)
                    {
                        var loTableBlock = (TableBlock)poBlock;
                        var loTableRowBlock = new TableRowBlock();
                        var loTableCellBlock = new TableCellBlock();
                        var loParagraphBlock = new ParagraphBlock();
                        loTableBlock.AddRow(loTableRowBlock);
                        loTableRowBlock.AddCell(loTableCellBlock);
                        loTableCellBlock.AddParagraph(loParagraphBlock);
                        // For a table, blnCreateRefereceToEnd stays false, so no end marker is
                        // written.
                        loParagraphBlock.AddElement(new URIReference("[" + liTreeNodeLevel + ".SONST]",
                            new Uri($"http://DocNodeLink.{Key}"), loColor));
                    }
                    else if (poBlock is TableRowBlock)
                    {
                        var loTableRowBlock = (TableRowBlock)poBlock;
                        var loTableCellBlock = new TableCellBlock();
                        var loParagraphBlock = new ParagraphBlock();
                        loTableRowBlock.AddCell(loTableCellBlock);
                        loTableCellBlock.AddParagraph(loParagraphBlock);
                        loParagraphBlock.AddElement(new URIReference("[" + liTreeNodeLevel + ".SONST]",
                            new Uri($"http://DocNodeLink.{Key}"), loColor));
                        // In a row, the label is added once as a link and once as plain colored
                        // text. The end marker later becomes a separate paragraph in the parent
                        // container, not part of the row.
                        loParagraphBlock.AddElement(new TextPart("[" + liTreeNodeLevel + ".SONST]", loColor, false));
                        blnCreateRefereceToEnd = true;
                    }
                    else
                    {
                        // Any other block type stops the build with an exception.
                        throw new Exception("Unknown block type!");
                    }
                }
                else if (poParentStructureContainer != null)
                {
                    var loParagraphBlock = new ParagraphBlock();
                    loParagraphBlock.AddElement(new URIReference("[" + liTreeNodeLevel + ".SONST]",
                        new Uri($"http://DocNodeLink.{Key}"), loColor));
                    loParagraphBlock.AddElement(new LineFeed());
                    poParentStructureContainer.AddBlock(loParagraphBlock);
                    blnCreateRefereceToEnd = true;
                }

                // Children get the same container and block as this node, so their output lands
                // where the else itself sits.
                foreach (BaseNode loNode in Nodes)
                {
                    if (loNode is BaseBranchNode)
                    {
                        ((BaseBranchNode)loNode).BuildDOM(pbIgnoreSwitches, poDOM, poParentStructureContainer, poBlock,
                            pbBuildClassElementsAsTextReferences, poMarkupNodes);
                    }
                    else if (loNode is BaseContentNode)
                    {
                        ((BaseContentNode)loNode).BuildDOM(poDOM, poBlock, pbBuildClassElementsAsTextReferences,
                            poMarkupNodes);
                    }
                }

                // At tree level 2 inside a paragraph, for example, the output reads "[2.SONST]",
                // then the children's text, then "[2.ENDE]", and every marker links to this node's
                // Key.
                if (blnCreateRefereceToEnd)
                {
                    if (blnAnyParagraph)
                    {
                        var loParagraphBlock = (ParagraphBlock)poBlock;
                        loParagraphBlock.AddElement(new URIReference("[" + liTreeNodeLevel + ".ENDE]",
                            new Uri($"http://DocNodeLink.{Key}"), loColor));
                    }
                    else
                    {
                        var loParagraphBlock = new ParagraphBlock();
                        loParagraphBlock.AddElement(new URIReference("[" + liTreeNodeLevel + ".ENDE]",
                            new Uri($"http://DocNodeLink.{Key}"), loColor));
                        loParagraphBlock.AddElement(new LineFeed());
                        poParentStructureContainer.AddBlock(loParagraphBlock);
                    }
                }
            }
            else
            {
                // In a normal build, children are rendered only when GetElseResult is true. No
                // markers are written, and IsIfChainActiveForNode is not consulted here.
                if (GetElseResult())
                {
                    foreach (BaseNode loNode in Nodes)
                    {
                        if (loNode is BaseBranchNode)
                        {
                            ((BaseBranchNode)loNode).BuildDOM(pbIgnoreSwitches, poDOM, poParentStructureContainer, poBlock,
                                pbBuildClassElementsAsTextReferences, poMarkupNodes);
                        }
                        else if (loNode is BaseContentNode)
                        {
                            ((BaseContentNode)loNode).BuildDOM(poDOM, poBlock, pbBuildClassElementsAsTextReferences,
                                poMarkupNodes);
                        }
                    }
                }
            }
        }

        public override Type GetItemType()
        {
            return typeof(ElseItem);
        }

        internal override void SetItemReferenceHandler(Guid poItemKey, Handler.Datastore poDS, bool bAddNodeReference = true)
        {
            SetItemReferenceHandler<ElseItem>(poItemKey, poDS, bAddNodeReference);
        }

        /// <summary>
        /// Returns false when the node is its own real tree parent, or when the root is neither a
        /// dialog tree nor a document tree. In a dialog tree under a ScreenNode, a ScreenNode may
        /// be appended before the parent's own rules are asked; all other requests go to the real
        /// tree parent.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            if (RootNode is DialogTreeRootNode)
            {
                BaseNode loTreeParentNode = this.GetRealTreeParentNode();
                if (!loTreeParentNode.Equals(this))
                {
                    if (loTreeParentNode.GetType() == typeof(ScreenNode))
                        if (poNodeType == typeof(ScreenNode))
                            return true;
                    return (loTreeParentNode).AppendAllowed(poNodeType);
                }
            }
            else if (RootNode is DocumentTreeRootNode)
            {
                BaseNode loTreeParentNode = GetRealTreeParentNode();
                if (!loTreeParentNode.Equals(this))
                {
                    return (loTreeParentNode).AppendAllowed(poNodeType);
                }
            }
            else return false;
            return false;
        }

        #endregion

        #region accessor

        public ElseItem Item => (ElseItem)base.Item;

        protected override Logger moLogger => _moLogger;

        #endregion
    }
}
