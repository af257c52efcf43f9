/*
 * Builds one table row. It must receive the enclosing TableBlock as its block, adds a new row to
 * it, and lets its cell nodes fill that row. As its own real tree parent, a row holds only
 * annotations and table cells.
 */
using AuditData.DatastoreItems.Branches;
using AuditData.Serializer;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Contents;
using lanneTec.Document;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using NLog;
using System;
using System.Collections.Generic;
using AuditData.TreeNodes.Branches;

namespace AuditData.TreeNodes.Branches
{
    [Serializable]
    public sealed class TableRowNode : BaseBranchNode
    {
        #region private

        private object _Value;
        private static Logger _moLogger = LogManager.GetCurrentClassLogger();

        #endregion

        #region constructor/destructor

        internal TableRowNode()
        {
        }

        #endregion

        #region protected members

        public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
            // The header flag is copied from the item onto the row block.
            var loTableRowBlock = new TableRowBlock();
            loTableRowBlock.TableHeader = Item.TableHeader;

            // A row can only be built with a TableBlock as the current block. Anything else, null
            // included, throws before the row is added.
            if (!(poBlock is TableBlock))
                throw new Exception("Eine Zeile muss in eine Tabelle eingefügt werden!");

            var loTableBlock = (TableBlock)poBlock;

            loTableBlock.AddRow(loTableRowBlock);

            // Branch children, normally TableCellNodes, receive the new row as their block.
            // Content children receive the table block instead.
            foreach (BaseNode loNode in Nodes)
            {
                if (loNode is BaseBranchNode)
                {
                    ((BaseBranchNode)loNode).BuildDOM(pbIgnoreSwitches, poDOM, poParentStructureContainer, loTableRowBlock, pbBuildClassElementsAsTextReferences, poMarkupNodes);
                }
                else if (loNode is BaseContentNode)
                {
                    ((BaseContentNode)loNode).BuildDOM(poDOM, poBlock, pbBuildClassElementsAsTextReferences, poMarkupNodes);
                }
            }
        }

        public override Type GetItemType()
        {
            return typeof(TableRowItem);
        }

        internal override void SetItemReferenceHandler(Guid poItemKey, Handler.Datastore poDS, bool bAddNodeReference = true)
        {
            SetItemReferenceHandler<TableRowItem>(poItemKey, poDS, bAddNodeReference);
        }

        /// <summary>
        /// As its own real tree parent, a row allows only annotations and table cells; otherwise
        /// the real tree parent decides.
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
                else if (poNodeType == typeof(TableCellNode))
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

        public TableRowItem Item => (TableRowItem)base.Item;

        /// <summary>
        /// Cells are keyed by each cell node's Key, so lookups go by Guid.
        /// </summary>
        private KeyedCollectionEx<Guid, TableCellNode> _Cells = new KeyedCollectionEx<Guid, TableCellNode>(poCellNode => poCellNode.Key);

        public KeyedCollectionEx<Guid, TableCellNode> Cells
        {
            get { return _Cells; }
            set { _Cells = value; }
        }

        /// <summary>
        /// Untyped value kept with the row; nothing here reads it beyond this accessor.
        /// </summary>
        public object Value
        {
            get { return _Value; }
            set { _Value = value; }
        }

        #endregion
    }
}
