using System;
using System.Xml.Serialization;
using ValbeTo;
using AuditData.TreeNodes;
using NLog;

namespace AuditData.DatastoreItems.Branches
{
    /// <summary>
    /// Evaluator-Gliederungs-Root Eintrag
    /// </summary>
    [Serializable()]
    public sealed class ClassRootItem : BaseRootItem
    {

        /// <summary>
        /// Instanz vom NLog Logger
        /// </summary>
        private static Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// default Konstruktor für XML-Serialisierung
        /// </summary>
        public ClassRootItem() : base()
        {
        }

        /// <summary>
        /// Returns the mapped TreeNode-Type for this datastore-item
        /// </summary>
        public override Type GetNodeType()
        {
            // The root item maps to the tree's root node type for the class outline.
            return typeof(TreeNodes.Branches.ClassTreeRootNode);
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
                // Placeholder label for the class root, marked by the leading percent sign.
                DisplayNameOrType = "%ClassRoot";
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
