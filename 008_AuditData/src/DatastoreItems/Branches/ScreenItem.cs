using System;
using NLog;
using System.Xml.Serialization;

namespace AuditData.DatastoreItems.Branches
{
    /// <summary>
    /// Screen item; it links to a chapter and to a position by key and names the input group it
    /// belongs to.
    /// </summary>
    [Serializable()]
    public sealed class ScreenItem : BaseItem
    {

        /// <summary>
        /// Instanz vom NLog Logger
        /// </summary>
        private static Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();


        /// <summary>
        /// Guid.Empty means no chapter is linked.
        /// </summary>
        private System.Guid _ChapterLinkKey = System.Guid.Empty;
        /// <summary>
        /// Guid.Empty means no position is linked.
        /// </summary>
        private System.Guid _PositionLinkKey = System.Guid.Empty;
        /// <summary>
        /// Null means the field belongs to no input group.
        /// </summary>
        private string _InputGroup = null;

        /// <summary>
        /// default Konstruktor für XML-Serialisierung
        /// </summary>
        public ScreenItem() : base()
        {
        }

        /// <summary>
        /// The declaration node of a screen item is its screen node.
        /// </summary>
        [XmlIgnore]
        public new TreeNodes.Branches.ScreenNode DeclarationNode
        {
            get { return (TreeNodes.Branches.ScreenNode)base.DeclarationNode; }
        }

        /// <summary>
        /// Returns the mapped TreeNode-Type for this datastore-item
        /// </summary>
        public override Type GetNodeType()
        {
            return typeof(TreeNodes.Branches.ScreenNode);
        }

        /// <summary>
        /// Erstellt einen neuen BaseNode(ableitung) mit der Referenz auf dieses BaseItem(ableitung)
        /// </summary>
        public override TreeNodes.BaseNode CreateNewReferenceNode()
        {
            var oNode = new TreeNodes.Branches.ScreenNode();
            // An empty Guid is passed to InitNewItemNode, so no specific key is supplied by this
            // call.
            return InitNewItemNode(oNode, default(Guid));
        }

        /// <summary>
        /// Name des Datastore-Elements, wenn kein Name definiert ist, wird stattdessen der Standardname der Klasse zurückgegeben
        /// </summary>
        /// <param name="pbDisplayItemType">
        /// wenn true wird der Typ des Elements auf deutsch zurückgegeben anstelle des Namens falls dieser definiert ist
        /// </param>
        public override string DisplayNameOrType(bool pbDisplayItemType = false)
        {
            string DisplayNameOrType = null;
            ValbeTo.Logging.TraceEnterMethods();

            // A blank Name, or a request for the type, yields the placeholder label.
            if (string.IsNullOrWhiteSpace(Name) | pbDisplayItemType)
            {
                DisplayNameOrType = "%Screen";
            }
            else
            {
                DisplayNameOrType = Name;
            }

            ValbeTo.Logging.TraceLeaveMethods();
            return DisplayNameOrType;
        }

        /// <summary>
        /// Verlinkung auf den Abschnitt
        /// </summary>
        public System.Guid ChapterLinkKey
        {
            get
            {
                return _ChapterLinkKey;
            }
            set
            {
                _ChapterLinkKey = value;
            }
        }

        /// <summary>
        /// Verlinkung auf dieses Element an der verlinkten Stelle
        /// </summary>
        public System.Guid PositionLinkKey
        {
            get
            {
                return _PositionLinkKey;
            }
            set
            {
                _PositionLinkKey = value;
            }
        }

        /// <summary>
        /// definiert zu welcher Eingabegruppe dieses Richtexteingabefeld gehört
        /// </summary>
        public string InputGroup
        {
            get
            {
                return _InputGroup;
            }
            set
            {
                _InputGroup = value;
            }
        }

        /// <summary>
        /// Instanz vom NLog Logger
        /// </summary>
        protected override NLog.Logger moLogger
        {
            get
            {
                return _moLogger;
            }
        }
    }
}
