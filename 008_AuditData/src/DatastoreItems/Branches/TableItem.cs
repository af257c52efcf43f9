/*
 * Represents a table in the item tree. It stores a style name and a total width percentage, and
 * may hold a BlockIndividualization with login and date fields. TableNode is its tree node type,
 * and "%Tabelle" is the fallback label. The values are stored as set and are not checked against
 * each other.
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
    public sealed class TableItem : BaseItem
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
        /// <summary>
        /// An int that defaults to 100, while CustomTable keeps its total width as a double.
        /// </summary>
        private int _TableWidthTotalPercent = 100;
        /// <summary>
        /// The login starts null and the date starts at DateTime.MinValue.
        /// </summary>
        private string _IndividualizationModifyWinLogin;
        private DateTime _IndividualizationModifyDate;
        private BlockIndividualization _BlockIndividualization;

        public TableItem()
        {
        }

        /// <summary>
        /// True exactly when BlockIndividualization is non-null; its content is not examined.
        /// </summary>
        public bool HasParagraphIndividualization()
        {
            bool result = false;
            result = false;
            if (this._BlockIndividualization != null)
            {
                return true;
            }
            return result;
        }

        public override Type GetNodeType()
        {
            return typeof(TableNode);
        }

        /// <summary>
        /// Creates a TableNode and hands it, with new Guid(), to InitNewItemNode.
        /// </summary>
        public override BaseNode CreateNewReferenceNode()
        {
            return this.InitNewItemNode(new TableNode(), new Guid());
        }

        /// <summary>
        /// Returns "%Tabelle" for a null, empty or whitespace Name, or when pbDisplayItemType is
        /// true. For example, Name "Costs" with false yields "Costs".
        /// </summary>
        public override string DisplayNameOrType(bool pbDisplayItemType = false)
        {
            Logging.TraceEnterMethods();
            string local;
            if (string.IsNullOrWhiteSpace(base.Name) || pbDisplayItemType)
            {
                local = "%Tabelle";
            }
            else
            {
                local = base.Name;
            }
            Logging.TraceLeaveMethods();
            return local;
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
        /// Stored without a range check, so 0 and values above 100 pass through.
        /// </summary>
        public int TableWidthTotalPercent
        {
            get
            {
                return this._TableWidthTotalPercent;
            }
            set
            {
                this._TableWidthTotalPercent = value;
            }
        }

        public string IndividualizationModifyWinLogin
        {
            get
            {
                return this._IndividualizationModifyWinLogin;
            }
            set
            {
                this._IndividualizationModifyWinLogin = value;
            }
        }

        public DateTime IndividualizationModifyDate
        {
            get
            {
                return this._IndividualizationModifyDate;
            }
            set
            {
                this._IndividualizationModifyDate = value;
            }
        }

        /// <summary>
        /// Plain storage: assigning this does not update the login or the date.
        /// </summary>
        public BlockIndividualization BlockIndividualization
        {
            get
            {
                return this._BlockIndividualization;
            }
            set
            {
                this._BlockIndividualization = value;
            }
        }

    }
}
