using System;
using ValbeTo;
using NLog;

namespace AuditData.DatastoreItems.Contents
{
    /// <summary>
    /// Anmerkungsobjekt
    /// </summary>
    [Serializable()]
    public sealed class AnnotationItem : BaseItem
    {

        /// <summary>
        /// Instanz vom NLog Logger
        /// </summary>
        private static Logger _moLogger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Visibility levels are single-bit values (1, 2, 4), so they can be tested or combined as
        /// flags; keep new members on unused bits.
        /// </summary>
        public enum penVisibility : int
        {
            /// <summary>
            /// Anmerkung ist nur für sich selbst sichtbar und kann mit den vererbten Visibilities überschrieben werden
            /// </summary>
            vPrivate = 1,
            /// <summary>
            /// Anmerkung ist für alle Objekte der Gliederung sichtbar
            /// </summary>
            vInternal = 2,
            /// <summary>
            /// Anmerkung ist für alle sichtbar
            /// </summary>
            vPublic = 4
        }

        /// <summary>
        /// default Konstruktor für XML-Serialisierung
        /// </summary>
        public AnnotationItem() : base()
        {
        }

        /// <summary>
        /// Returns the mapped TreeNode-Type for this datastore-item
        /// </summary>
        public override Type GetNodeType()
        {
            // The tree builds an AnnotationNode for this item; this type must match the node
            // created in CreateNewReferenceNode.
            return typeof(TreeNodes.Contents.AnnotationNode);
        }

        /// <summary>
        /// Erstellt einen neuen BaseNode(ableitung) mit der Referenz auf dieses BaseItem(ableitung)
        /// </summary>
        public override TreeNodes.BaseNode CreateNewReferenceNode()
        {
            var oNode = new TreeNodes.Contents.AnnotationNode();
            // An empty Guid is passed to InitNewItemNode, so the new node carries no specific key
            // of its own from this call.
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
            // Non-short-circuit OR: both operands are evaluated, which is harmless here because
            // neither has side effects. A null, empty or whitespace-only Name falls back to the
            // type label.
            if (string.IsNullOrWhiteSpace(Name) | pbDisplayItemType)
            {
                // The leading percent sign marks the label as a placeholder rather than a
                // user-given name; every item type returns its own such label.
                DisplayNameOrType = "%Annotation";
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
