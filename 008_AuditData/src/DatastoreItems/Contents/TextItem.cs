using System;
using ValbeTo;
using NLog;

namespace AuditData.DatastoreItems.Contents
{
    /// <summary>
    /// Fließtext-Item
    /// </summary>
    [Serializable()]
    public sealed class TextItem : BaseItem
    {

        /// <summary>
        /// Instanz vom NLog Logger
        /// </summary>
        private static Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// default Konstruktor für XML-Serialisierung
        /// </summary>
        public TextItem() : base()
        {
        }

        /// <summary>
        /// Returns the mapped TreeNode-Type for this datastore-item
        /// </summary>
        public override Type GetNodeType()
        {
            // The tree builds a TextNode for this item; this type must match the node created in
            // CreateNewReferenceNode.
            return typeof(TreeNodes.Contents.TextNode);
        }

        /// <summary>
        /// Erstellt einen neuen BaseNode(ableitung) mit der Referenz auf dieses BaseItem(ableitung)
        /// </summary>
        public override TreeNodes.BaseNode CreateNewReferenceNode()
        {
            var oNode = new TreeNodes.Contents.TextNode();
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

            // Both operands are always evaluated; a blank Name or a type request gives the
            // placeholder label.
            if (string.IsNullOrWhiteSpace(Name) | pbDisplayItemType)
            {
                // Placeholder label for plain text items, marked by the leading percent sign.
                DisplayNameOrType = "%Text";
            }
            else
            {
                DisplayNameOrType = Name;
            }

            ValbeTo.Logging.TraceLeaveMethods();
            return DisplayNameOrType;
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
