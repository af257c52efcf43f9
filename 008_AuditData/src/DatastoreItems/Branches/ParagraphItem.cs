/*
 * Represents a paragraph in the item tree. It stores a style name, a justification and an
 * automatic-spacing flag, and may hold a BlockIndividualization with login and date fields.
 * ParagraphNode is its tree node type, and the label falls back to "%Absatz". All properties are
 * plain stored values without checks.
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
    public sealed class ParagraphItem : BaseItem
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
        /// Justification takes the zero value of the DOCXGenerator JustificationTypes enum, since
        /// it has no initializer.
        /// </summary>
        private lanneTec.Document.Generators.DOCXGenerator.JustificationTypes _Justification;
        /// <summary>
        /// The login starts null and the date starts at DateTime.MinValue until a caller sets them.
        /// </summary>
        private string _IndividualizationModifyWinLogin;
        private DateTime _IndividualizationModifyDate;
        private BlockIndividualization _BlockIndividualization;

        public ParagraphItem()
        {
        }

        public override Type GetNodeType()
        {
            return typeof(ParagraphNode);
        }

        /// <summary>
        /// Wraps a new ParagraphNode through the inherited InitNewItemNode, passing new Guid().
        /// </summary>
        public override BaseNode CreateNewReferenceNode()
        {
            return this.InitNewItemNode(new ParagraphNode(), new Guid());
        }

        /// <summary>
        /// A null Name or "   " yields "%Absatz". Name "Intro" yields "Intro" unless
        /// pbDisplayItemType is true.
        /// </summary>
        public override string DisplayNameOrType(bool pbDisplayItemType = false)
        {
            Logging.TraceEnterMethods();
            string local;
            if (string.IsNullOrWhiteSpace(base.Name) || pbDisplayItemType)
            {
                local = "%Absatz";
            }
            else
            {
                local = base.Name;
            }
            Logging.TraceLeaveMethods();
            return local;
        }

        /// <summary>
        /// Looks only at BlockIndividualization: non-null gives true and null gives false.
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
        /// Only AutomaticSpacing carries MultiEditEnabledAttribute in this class, and it starts
        /// true.
        /// </summary>
        [MultiEditEnabledAttribute()]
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
        /// Assigning a value here leaves IndividualizationModifyWinLogin and
        /// IndividualizationModifyDate as they were.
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
