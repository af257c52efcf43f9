using System;
using ValbeTo;
using NLog;

namespace AuditData.DatastoreItems.Branches
{
    /// <summary>
    /// Evaluator-Gliederungs-Root Eintrag
    /// </summary>
    [Serializable()]
    public sealed class DialogRootItem : BaseRootItem
    {

        /// <summary>
        /// Instanz vom NLog Logger
        /// </summary>
        private static Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Zero stands for a version that has not been set; the value is a double, so minor
        /// versions are fractional.
        /// </summary>
        private double _templateVersion = 0;
        /// <summary>
        /// Empty strings, not null, until assigned.
        /// </summary>
        private string _templateName = string.Empty;
        private string _templateDescription = string.Empty;

        /// <summary>
        /// default Konstruktor für XML-Serialisierung
        /// </summary>
        public DialogRootItem() : base()
        {
        }

        /// <summary>
        /// Returns the mapped TreeNode-Type for this datastore-item
        /// </summary>
        public override Type GetNodeType()
        {
            // The root item maps to the tree's root node type for dialogs.
            return typeof(TreeNodes.Branches.DialogTreeRootNode);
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
                // Placeholder label for the dialog root, marked by the leading percent sign.
                DisplayNameOrType = "%DialogRoot";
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

        public string TemplateName
        {
            get
            {
                return _templateName;
            }
            set
            {
                _templateName = value;
            }
        }

        /// <summary>
        /// Stored as it is given; no range or format is enforced.
        /// </summary>
        public double TemplateVersion
        {
            get
            {
                return _templateVersion;
            }
            set
            {
                _templateVersion = value;
            }
        }

        public string TemplateDescription
        {
            get
            {
                return _templateDescription;
            }
            set
            {
                _templateDescription = value;
            }
        }
    }
}
