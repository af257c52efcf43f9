using System;
using lanneTec.Document.Generators;
using ValbeTo;
using NLog;

namespace AuditData.DatastoreItems.Branches
{
    /// <summary>
    /// Dokument-Gliederungs-Root Einträge
    /// </summary>
    [Serializable()]
    public sealed class DocumentRootItem : BaseRootItem
    {

        /// <summary>
        /// Instanz vom NLog Logger
        /// </summary>
        private static Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// These fields have no property here, so they are reachable only from inside this class.
        /// </summary>
        private string _templateName = string.Empty;
        private string _templateDescription = string.Empty;

        /// <summary>
        /// default Konstruktor für XML-Serialisierung
        /// </summary>
        public DocumentRootItem() : base()
        {
        }

        /// <summary>
        /// Returns the mapped TreeNode-Type for this datastore-item
        /// </summary>
        public override Type GetNodeType()
        {
            // The root item maps to the tree's root node type for documents.
            return typeof(TreeNodes.Branches.DocumentTreeRootNode);
        }

        /// <summary>
        /// Erstellt einen neuen BaseNode(ableitung) mit der Referenz auf dieses BaseItem(ableitung)
        /// </summary>
        public override TreeNodes.BaseNode CreateNewReferenceNode()
        {
            // A root item always throws here, so it can never be placed under another node.
            throw new Exception("Nicht erlaubt auf einem Root-Element!");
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
                // Placeholder label for the document root, marked by the leading percent sign.
                DisplayNameOrType = "%DocumentRoot";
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
