/*
 * Represents one list entry in the document tree and builds it as a list block that holds a single
 * item and paragraph. Nested ListNodes become sublists of that item, while other children write
 * into the item's paragraph, so a tree of ListNodes yields a nested list. The list is built inside
 * a callback that is handed to BuildIndividualizedBlockDOM together with the item's block
 * individualization. The class also returns the merged text of the node and decides which node
 * types may be appended.
 */
using AuditData.DatastoreItems.Branches;
using AuditData.Serializer;
using AuditData.TreeNodes.Contents;
using NLog;
using System;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using System.Collections.Generic;
using lanneTec.Document;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;

namespace AuditData.TreeNodes.Branches
{
    [Serializable]
    public sealed class ListNode : BaseBranchNode
    {
        [NonSerialized] private static Logger _moLogger = LogManager.GetCurrentClassLogger();

        private string _Text;
        public string Text { get { return _Text; } set { _Text = value; } }

        /// <summary>
        /// Login and time of the last paragraph individualization change; these properties only
        /// store and return the values.
        /// </summary>
        private string _ParagraphIndividualizationModifyWinLogin;

        public string ParagraphIndividualizationModifyWinLogin
        {
            get => _ParagraphIndividualizationModifyWinLogin;
            set => _ParagraphIndividualizationModifyWinLogin = value;
        }


        private DateTime _ParagraphIndividualizationModifyDate;

        public DateTime ParagraphIndividualizationModifyDateTime
        {
            get => _ParagraphIndividualizationModifyDate;
            set => _ParagraphIndividualizationModifyDate = value;
        }

        #region constructor/destructor

        internal ListNode()
        {
        }


        #endregion

        #region protected members

        /// <summary>
        /// Baut den Listenpunkt als Liste mit einem Eintrag: im Eintrag eines übergeordneten Listenknotens als
        /// Unterliste, sonst im übergeordneten Container. Der Inhalt steht im Absatz des Eintrags, untergeordnete
        /// Listenknoten werden dessen Unterlisten. Die Individualisierung steht davor, danach oder an seiner Stelle.
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
            // The callback fires before the hidden check, so hidden list entries are still
            // reported.
            if (poDOM.StartNodeCallback != null)
            {
                poDOM.StartNodeCallback(this);
            }

            if (IsHiddenInDocument())
            {
                return;
            }

            // The default list output is built inside this lambda. The lambda is passed to
            // BuildIndividualizedBlockDOM together with Item.BlockIndividualization.
            BuildIndividualizedBlockDOM(Item.BlockIndividualization, pbBuildClassElementsAsTextReferences, poDOM, poParentStructureContainer, () =>
            {
                // Top-level lists use the style of level 1, nested lists the next ones
                int liLevel = GetNodeTypeTreeLevel() + 1;
                ListBlock loListBlock = new ListBlock(GetStyleAttributes(GetStyleName(liLevel)));
                ListItemBlock loListItemBlock = new ListItemBlock();
                ParagraphBlock loParagraph = new ParagraphBlock();

                // Spacing of the entry's paragraph follows the item's AutomaticSpacing setting.
                loParagraph.AutoSpacing = Item.AutomaticSpacing;
                loListItemBlock.AddParagraph(loParagraph);
                loListBlock.AddItem(loListItemBlock);

                // A parent ListNode passes its ListItemBlock as poBlock, so this list becomes a
                // sublist of that entry. Any other block, a paragraph or null included, puts the
                // list into the parent container instead.
                if (poBlock is ListItemBlock)
                {
                    ((ListItemBlock)poBlock).AddSubList(loListBlock);
                }
                else
                {
                    poParentStructureContainer.AddBlock(loListBlock);
                }

                // The order of the checks matters: ListNode is also a branch node, so it must be
                // tested first to get the list item rather than the paragraph. For example, List A
                // with a child List B and a child TextNode T gives A's item with T in its
                // paragraph and B's list as its sublist.
                foreach (BaseNode loNode in Nodes)
                {
                    if (loNode is ListNode)
                    {
                        ((ListNode)loNode).BuildDOM(pbIgnoreSwitches, poDOM, poParentStructureContainer, loListItemBlock, pbBuildClassElementsAsTextReferences, poMarkupNodes);
                    }
                    else if (loNode is BaseBranchNode)
                    {
                        ((BaseBranchNode)loNode).BuildDOM(pbIgnoreSwitches, poDOM, poParentStructureContainer, loParagraph, pbBuildClassElementsAsTextReferences, poMarkupNodes);
                    }
                    else if (loNode is BaseContentNode)
                    {
                        ((BaseContentNode)loNode).BuildDOM(poDOM, loParagraph, pbBuildClassElementsAsTextReferences, poMarkupNodes);
                    }
                }
            });
        }

        /// <summary>
        /// Liefert den gesamten Text des Listenknotens; dabei werden alle untergeordneten Knoten verschmolzen.
        /// </summary>
        public string GetFullListNodeText(string psTempPath, string psExcelChartSystemTemplatesPath, string psExcelChartCustomTemplatesPath, bool pbIgnoreSwitches, bool pbBuildClassElementsAsTextReferences)
        {
            // Delegates to GetFullText with null as the last argument and passes the three path
            // parameters through unchanged.
            return GetFullText(psTempPath, psExcelChartSystemTemplatesPath, psExcelChartCustomTemplatesPath, pbIgnoreSwitches, pbBuildClassElementsAsTextReferences, null);
        }

        public override Type GetItemType()
        {
            return typeof(ListItem);
        }

        internal override void SetItemReferenceHandler(Guid poItemKey, Handler.Datastore poDS, bool bAddNodeReference = true)
        {
            SetItemReferenceHandler<ListItem>(poItemKey, poDS, bAddNodeReference);
        }

        /// <summary>
        /// As its own real tree parent, a list entry accepts the twenty types listed below:
        /// annotations, variables, functions, if and else nodes, and inline content such as text,
        /// tabs, footnotes, line and page breaks, charts and images. Sections and nested lists are
        /// accepted as well. Otherwise the real tree parent decides.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            BaseNode loTreeParentNode = this.GetRealTreeParentNode();

            if (loTreeParentNode.Equals(this))
            {
                if (poNodeType == typeof(AnnotationNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(StringVariableNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(NumericVariableNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(DateTimeVariableNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(BooleanVariableNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(StringFunctionNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(DateTimeFunctionNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(BooleanFunctionNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(NumericFunctionNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(IfNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(ElseNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(TabulatorNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(TextNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(FootnoteNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(LinebreakNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(ChartNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(ImageNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(PagebreakNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(SectionNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(ListNode))
                {
                    return true;
                }
                else return false;
            }
            return (loTreeParentNode).AppendAllowed(poNodeType);
        }


        #endregion

        #region accessor

        /// <summary>
        /// Typed view of the base item. BuildDOM reads its BlockIndividualization and
        /// AutomaticSpacing.
        /// </summary>
        public ListItem Item => (ListItem)base.Item;

        protected override Logger moLogger => _moLogger;

        #endregion
    }
}
