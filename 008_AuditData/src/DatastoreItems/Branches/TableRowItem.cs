/*
 * Represents a table row in the item tree. It stores a header flag, a style name, a justification
 * and a row height. TableRowNode is its tree node type, and "%Tabellenzeile" is the fallback
 * label. Values are kept exactly as assigned.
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
    public sealed class TableRowItem : BaseItem
    {
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();
        protected override NLog.Logger moLogger
        {
            get
            {
                return _moLogger;
            }
        }

        /// <summary>
        /// TableHeader starts false and RowHeight starts at 0. Justification takes the zero value
        /// of its enum.
        /// </summary>
        private bool _TableHeader;
        private string _StyleName = "";
        private lanneTec.Document.Generators.DOCXGenerator.JustificationTypes _Justification;
        private double _RowHeight;

        public TableRowItem()
        {
        }

        public override Type GetNodeType()
        {
            return typeof(TableRowNode);
        }

        /// <summary>
        /// Creates a TableRowNode and passes it, with new Guid(), to the inherited InitNewItemNode.
        /// </summary>
        public override BaseNode CreateNewReferenceNode()
        {
            return this.InitNewItemNode(new TableRowNode(), new Guid());
        }

        /// <summary>
        /// A blank or null Name, or pbDisplayItemType set to true, gives "%Tabellenzeile";
        /// otherwise Name is returned unchanged.
        /// </summary>
        public override string DisplayNameOrType(bool pbDisplayItemType = false)
        {
            Logging.TraceEnterMethods();
            string local;
            if (string.IsNullOrWhiteSpace(base.Name) || pbDisplayItemType)
            {
                local = "%Tabellenzeile";
            }
            else
            {
                local = base.Name;
            }
            Logging.TraceLeaveMethods();
            return local;
        }

        /// <summary>
        /// Has the same name and type as CustomRow.TableHeader in the adaption model.
        /// </summary>
        public bool TableHeader
        {
            get
            {
                return this._TableHeader;
            }
            set
            {
                this._TableHeader = value;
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

        /// <summary>
        /// No range check: negative heights are stored as given.
        /// </summary>
        public double RowHeight
        {
            get
            {
                return this._RowHeight;
            }
            set
            {
                this._RowHeight = value;
            }
        }
    }
}
