/*
 * Implements the if branch of a conditional: its children are rendered only when the IfItem's
 * condition holds. When switches are ignored, it instead renders all children between colored
 * "[level.WENN:name]" and "[level.ENDE]" link markers, with the color showing the condition's
 * result. ElseNode reads this node's Item to decide whether a following else applies, so the
 * item's result and parameter state matter beyond this class. The appending rules depend on
 * whether the root is a dialog tree or a document tree.
 */
using System;
using System.Collections.Generic;
using AuditData.DatastoreItems.Branches;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Contents;
using NLog;

using lanneTec.Document.Blocks;
using lanneTec.Document;
using lanneTec.Document.Containers;
using lanneTec.Document.Elements;
using lanneTec.Elements;

namespace AuditData.TreeNodes.Branches
{
    [Serializable]
    public sealed class IfNode : BaseBranchNode
    {
        [NonSerialized]
        private static Logger _moLogger = LogManager.GetCurrentClassLogger();

        #region constructor/destructor

        internal IfNode()
        {
        }

        #endregion

        #region protected members

        public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
            // With switches ignored, markers are written and every child is built, whatever the
            // condition yields.
            if (pbIgnoreSwitches)
            {
                int liTreeNodeLevel = GetNodeTypeTreeLevel();
                bool blnCreateRefereceToEnd = false;
                bool blnAnyParagraph = false;

                System.Drawing.Color loColor = ValbeTo.GlobalSettings.DocumentBuilder.ColorFalseSwitches;
                // The color comes from Item.GetIfResult alone; no chain or parameter check is made
                // here.
                if (Item.GetIfResult())
                    loColor = ValbeTo.GlobalSettings.DocumentBuilder.ColorTrueSwitches;

                // The opening marker goes inline into a paragraph, into a new row and cell of a
                // table, or into a new cell of a row. With no block, it becomes its own paragraph
                // in the parent container. Any other block type throws.
                if (poBlock != null)
                {
                    if (poBlock is ParagraphBlock)
                    {
                        var loParagraphBlock = (ParagraphBlock)poBlock;
                        // The label combines the tree level with the item name, so level 1 and
                        // item name Total give "[1.WENN:Total]". The link target carries this
                        // node's Key.
                        loParagraphBlock.AddElement(new URIReference("[" + liTreeNodeLevel.ToString() + ".WENN:" + Item.Name + "]", new Uri($"http://DocNodeLink.{Key}"), loColor));
                        blnAnyParagraph = true;
                        blnCreateRefereceToEnd = true;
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
                        // written in this case.
                        loParagraphBlock.AddElement(new URIReference("[" + liTreeNodeLevel.ToString() + ".WENN:" + Item.Name + "]", new Uri($"http://DocNodeLink.{Key}"), loColor));
                    }
                    else if (poBlock is TableRowBlock)
                    {
                        var loTableRowBlock = (TableRowBlock)poBlock;

                        var loTableCellBlock = new TableCellBlock();
                        var loParagraphBlock = new ParagraphBlock();

                        loTableRowBlock.AddCell(loTableCellBlock);
                        loTableCellBlock.AddParagraph(loParagraphBlock);
                        loParagraphBlock.AddElement(new URIReference("[" + liTreeNodeLevel.ToString() + ".WENN:" + Item.Name + "]", new Uri($"http://DocNodeLink.{Key}"), loColor));
                        // In a row, blnAnyParagraph stays false, so the end marker later becomes
                        // its own paragraph in the parent container.
                        blnCreateRefereceToEnd = true;
                    }
                    else
                    {
                        throw new Exception("Unknown Blocktype!");
                    }
                }
                else if (poParentStructureContainer != null)
                {
                    var loParagraphBlock = new ParagraphBlock();
                    loParagraphBlock.AddElement(new URIReference("[" + liTreeNodeLevel.ToString() + ".WENN:" + Item.Name + "]", new Uri($"http://DocNodeLink.{Key}"), loColor));
                    loParagraphBlock.AddElement(new LineFeed());
                    poParentStructureContainer.AddBlock(loParagraphBlock);

                    blnCreateRefereceToEnd = true;
                }

                // Children receive the same container and block, so their output flows into the
                // position of the if itself.
                foreach (BaseNode loNode in Nodes)
                {
                    if (loNode is BaseBranchNode)
                    {
                        ((BaseBranchNode)loNode).BuildDOM(pbIgnoreSwitches, poDOM, poParentStructureContainer, poBlock, pbBuildClassElementsAsTextReferences, poMarkupNodes);
                    }
                    else if (loNode is BaseContentNode)
                    {
                        ((BaseContentNode)loNode).BuildDOM(poDOM, poBlock, pbBuildClassElementsAsTextReferences, poMarkupNodes);
                    }
                }

                // The end marker joins the same paragraph when the opening marker was inline.
                // Otherwise it is added to the parent container as a new paragraph ending in a
                // line feed.
                if (blnCreateRefereceToEnd)
                {
                    if (blnAnyParagraph)
                    {
                        var loParagraphBlock = (ParagraphBlock)poBlock;
                        loParagraphBlock.AddElement(new URIReference("[" + liTreeNodeLevel.ToString() + ".ENDE]", new Uri($"http://DocNodeLink.{Key}"), loColor));
                    }
                    else
                    {
                        var loParagraphBlock = new ParagraphBlock();
                        loParagraphBlock.AddElement(new URIReference("[" + liTreeNodeLevel.ToString() + ".ENDE]", new Uri($"http://DocNodeLink.{Key}"), loColor));
                        loParagraphBlock.AddElement(new LineFeed());
                        poParentStructureContainer.AddBlock(loParagraphBlock);
                    }
                }
            }
            else
            {
                // In a normal build, children appear only when the condition is true. No markers
                // are produced, and nothing is written when the condition is false.
                if (Item.GetIfResult())
                {
                    foreach (BaseNode loNode in Nodes)
                    {
                        if (loNode is BaseBranchNode)
                        {
                            ((BaseBranchNode)loNode).BuildDOM(pbIgnoreSwitches, poDOM, poParentStructureContainer, poBlock, pbBuildClassElementsAsTextReferences, poMarkupNodes);
                        }
                        else if (loNode is BaseContentNode)
                        {
                            ((BaseContentNode)loNode).BuildDOM(poDOM, poBlock, pbBuildClassElementsAsTextReferences, poMarkupNodes);
                        }
                    }
                }
            }
        }

        public override Type GetItemType()
        {
            return typeof(IfItem);
        }

        internal override void SetItemReferenceHandler(Guid poItemKey, Handler.Datastore poDS, bool bAddNodeReference = true)
        {
            SetItemReferenceHandler<IfItem>(poItemKey, poDS, bAddNodeReference);
        }

        /// <summary>
        /// In a dialog tree, the if itself accepts screens, segments and nested if or else nodes.
        /// In a document tree it defers to its real tree parent, or returns false when it is its
        /// own real parent. Any other root type gets false.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            if (RootNode is DialogTreeRootNode)
            {
                if (poNodeType == typeof(ScreenNode))
                    return true;
                else if (poNodeType == typeof(SegmentNode))
                    return true;
                else if (poNodeType == typeof(IfNode))
                    return true;
                else if (poNodeType == typeof(ElseNode))
                    return true;
                else
                    return false;
            }
            else if (RootNode is DocumentTreeRootNode)
            {
                BaseNode loTreeParentNode = this.GetRealTreeParentNode();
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

        /// <summary>
        /// Typed view of the base item. BuildDOM and ElseNode call its GetIfResult.
        /// </summary>
        public IfItem Item => (IfItem)base.Item;

        protected override Logger moLogger => _moLogger;

        #endregion
    }
}
