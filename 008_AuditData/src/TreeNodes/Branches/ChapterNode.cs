/*
 * Represents a chapter in the document tree. It computes the chapter's hierarchical number, builds
 * a heading and a nested structure container when the document DOM is built, and decides which
 * node types may be added under it. Numbering walks up through the enclosing chapters and joins
 * their positions, so "3.2" is the second chapter inside the third top-level one. BuildDOM
 * recurses only into branch children and passes them the chapter's own container, so nested
 * chapters end up nested in the output structure.
 */
using AuditData.DatastoreItems.Branches;
using NLog;
using System;
using AuditData.TreeNodes.Branches;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using lanneTec.Document;
using System.Collections.Generic;

namespace AuditData.TreeNodes.Branches
{
    /// <summary>
    /// The chapter's data comes from a ChapterItem; see GetItemType and the typed Item accessor.
    /// </summary>
    [Serializable]
    public sealed class ChapterNode : BaseBranchNode
    {
        #region private

        [NonSerialized] private static Logger _moLogger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Holds this chapter's heading and children in the built DOM. The field is excluded from
        /// serialization, and BuildDOM replaces it on every build before adding it to the parent
        /// container.
        /// </summary>
        [NonSerialized] private StructureContainer _DOMStructureContainer = new StructureContainer();

        #endregion

        #region constructor/destructor

        internal ChapterNode()
        {
        }

        #endregion

        #region accessors

        /// <summary>
        /// Erzeuget für alle Kapitel-Knoten den ordinalen Nummer des Kapitels als String
        /// </summary>
        public string GetOrdinalNumber(string psPostfix)
        {
            // Only the chapter children of the nearest enclosing chapter are counted. A top-level
            // chapter is counted among the root's chapter descendants instead.
            BaseBranchNode loParentOfType = ((BaseBranchNode)FindParentTypeNode(typeof(ChapterNode)));

            if (loParentOfType == null)
            {
                loParentOfType = RootNode;
            }

            // The position starts at 1 and rises once for each chapter listed before this one. If
            // this node is not in the list, the count ends one past the last entry.
            int liCounter = 1;    // Wir brauchen die aktuelle laufende Kapitelline
            string lsOutput;
            foreach (var loNode in loParentOfType.GetFirstChildNodesByTypeRecursivly<ChapterNode>())
            {
                if (loNode.Equals(this)) break;
                liCounter++;
            }

            // The dot separates this chapter's number from the suffix handed up by a nested
            // chapter. With an empty suffix only the number remains, so position 2 with "" gives
            // "2", and position 2 with "1" gives "2.1".
            lsOutput = liCounter + Convert.ToString((string.IsNullOrEmpty(psPostfix)) ? ("") : ("."));
            lsOutput += psPostfix;

            // Recurses into the enclosing chapter, which puts its own number in front. For
            // example, the second chapter inside the third top-level one yields "2", and the
            // parent turns that into "3.2". Without an enclosing chapter the text is returned as
            // it is.
            var loParentOfChapterType = ParentNode.GetParentByType<ChapterNode>();

            if (loParentOfChapterType != null)
                lsOutput = loParentOfChapterType.GetOrdinalNumber(lsOutput);

            return lsOutput;
        }

        /// <summary>
        /// Baut das Kapitel als eigenen StructureContainer im übergeordneten Container: zuerst die Überschrift
        /// (ohne Nummer, wenn der Renderer die Kapitel selbst nummeriert), dann die Kindknoten.
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
            // The start callback is raised before the hidden check, so it also sees chapters that
            // produce no output.
            if (poDOM.StartNodeCallback != null)
            {
                poDOM.StartNodeCallback(this);
            }

            if (IsHiddenInDocument())
            {
                return;
            }

            // Top-level chapters get heading level 1
            int liLevel = GetNodeTypeTreeLevel() + 1;
            // The heading text comes from OverloadText. The ordinal number is put in front only
            // when the target renderer does not number chapters itself, as in "3.2 Scope".
            string lsTitle = OverloadText();
            if (!poDOM.TargetRenerer.UseRenderersChapterNumbering)
            {
                lsTitle = GetOrdinalNumber("") + " " + lsTitle;
            }

            // Each build gets a new container, so a second build does not repeat the first one's blocks
            _DOMStructureContainer = new StructureContainer();
            poParentStructureContainer.AddContainer(_DOMStructureContainer);
            // The heading carries this node's Key and the level, and its style is looked up by the
            // level's style name.
            _DOMStructureContainer.AddBlock(new TOCHeadingBlock(lsTitle, Key, liLevel, GetStyleAttributes(GetStyleName(liLevel))));

            // Only branch children are built, into this chapter's container and with no current
            // block. Content nodes placed directly under a chapter are not rendered here, and
            // poADNodeStopType is not passed on.
            foreach (BaseNode loNode in Nodes)
            {
                if (loNode is BaseBranchNode)
                {
                    ((BaseBranchNode)loNode).BuildDOM(pbIgnoreSwitches, poDOM, _DOMStructureContainer, null, pbBuildClassElementsAsTextReferences, poMarkupNodes);
                }
            }
        }

        public override Type GetItemType()
        {
            return typeof(ChapterItem);
        }

        internal override void SetItemReferenceHandler(Guid poItemKey, Handler.Datastore poDS, bool bAddNodeReference = true)
        {
            SetItemReferenceHandler<ChapterItem>(poItemKey, poDS, bAddNodeReference);
        }
        /// <summary>
        /// A chapter that is its own real tree parent decides from the thirteen node types listed
        /// below. Otherwise the question goes to the real tree parent, so the chapter follows that
        /// node's rules.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            BaseNode loTreeParentNode = this.GetRealTreeParentNode();

            if (loTreeParentNode.Equals(this))
            {
                if (poNodeType == typeof(ChapterNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(PropertyOverloadTextNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(ParagraphNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(Contents.AnnotationNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(StructurePositionMarkerNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(AdaptionParagraphNode))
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
                else if (poNodeType == typeof(TableNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(ListNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(TocNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(TofNode))
                {
                    return true;
                }
                else if (poNodeType == typeof(SectionNode))
                {
                    return true;
                }
                else return false;
            }
            return (loTreeParentNode).AppendAllowed(poNodeType);
        }

        #endregion

        #region accessor

        protected override Logger moLogger => _moLogger;

        public ChapterItem Item => ((ChapterItem)(base.Item));

        #endregion
    }
}
