/*
 * Holds the layout of one table cell in the item tree: style, justification, vertical alignment,
 * spacing, merge flags, column and row spans, and a column width. TableCellNode is its tree node
 * type, and "%Tabellenzelle" is its fallback label. Values are stored as set, and no check ties
 * the spans, merges or width to the surrounding table.
 */
using System;
using NLog;
using ValbeTo;
using AuditData.CustomAttributes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes;

namespace AuditData.DatastoreItems.Branches
{
    [Serializable]
    public sealed class TableCellItem : BaseItem
    {
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();
        protected override NLog.Logger moLogger
        {
            get
            {
                return _moLogger;
            }
        }

        private string _StyleName = "";
        private bool _AutomaticSpacing = true;
        /// <summary>
        /// Both alignment enums take their zero value, since no initializer is given.
        /// </summary>
        private lanneTec.Document.Generators.DOCXGenerator.JustificationTypes _Justification;
        private lanneTec.Document.Generators.DOCXGenerator.VerticalAlignmentTypes _VerticalAlignment;
        /// <summary>
        /// Both merge flags start false.
        /// </summary>
        private bool _MergeLeft;
        private bool _MergeUp;
        /// <summary>
        /// Both spans start at 1. The setters accept 0 or negative numbers unchanged.
        /// </summary>
        private int _Colspan = 1;
        private int _Rowspan = 1;
        /// <summary>
        /// ColWidth starts at 0, and no unit or range is enforced here.
        /// </summary>
        private double _ColWidth;

        public TableCellItem()
        {
        }

        public override Type GetNodeType()
        {
            return typeof(TableCellNode);
        }

        /// <summary>
        /// Creates a TableCellNode and passes it, with new Guid(), to the inherited
        /// InitNewItemNode.
        /// </summary>
        public override BaseNode CreateNewReferenceNode()
        {
            return this.InitNewItemNode(new TableCellNode(), new Guid());
        }

        /// <summary>
        /// For example, Name "Total" yields "Total". A blank Name, or pbDisplayItemType set to
        /// true, yields "%Tabellenzelle".
        /// </summary>
        public override string DisplayNameOrType(bool pbDisplayItemType = false)
        {
            Logging.TraceEnterMethods();
            string local;
            if (string.IsNullOrWhiteSpace(base.Name) || pbDisplayItemType)
            {
                local = "%Tabellenzelle";
            }
            else
            {
                local = base.Name;
            }
            Logging.TraceLeaveMethods();
            return local;
        }

        public lanneTec.Document.Generators.DOCXGenerator.JustificationTypes Justification
        {
            get
            {
                return this._Justification;
            }
            set
            {
                this._Justification = value;
            }
        }

        public lanneTec.Document.Generators.DOCXGenerator.VerticalAlignmentTypes VerticalAlignment
        {
            get
            {
                return this._VerticalAlignment;
            }
            set
            {
                this._VerticalAlignment = value;
            }
        }

        public string StyleName
        {
            get
            {
                return this._StyleName;
            }
            set
            {
                this._StyleName = value;
            }
        }

        /// <summary>
        /// Defaults to true. Unlike the property of the same name in ParagraphItem, it carries no
        /// MultiEditEnabledAttribute.
        /// </summary>
        public bool AutomaticSpacing
        {
            get
            {
                return this._AutomaticSpacing;
            }
            set
            {
                this._AutomaticSpacing = value;
            }
        }

        public bool MergeLeft
        {
            get
            {
                return this._MergeLeft;
            }
            set
            {
                this._MergeLeft = value;
            }
        }

        public bool MergeUp
        {
            get
            {
                return this._MergeUp;
            }
            set
            {
                this._MergeUp = value;
            }
        }

        public int Colspan
        {
            get
            {
                return this._Colspan;
            }
            set
            {
                this._Colspan = value;
            }
        }

        public int Rowspan
        {
            get
            {
                return this._Rowspan;
            }
            set
            {
                this._Rowspan = value;
            }
        }

        public double ColWidth
        {
            get
            {
                return this._ColWidth;
            }
            set
            {
                this._ColWidth = value;
            }
        }
    }
}
