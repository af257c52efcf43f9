using System;
using ValbeTo;
using NLog;

namespace AuditData.DatastoreItems.Contents
{
    /// <summary>
    /// Section related class
    /// </summary>
    [Serializable()]
    public sealed class SectionItem : BaseItem
    {

        /// <summary>
        /// Instanz vom NLog Logger
        /// </summary>
        private static Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Holds the DOCX generator's section type; unless set, it stays at that enum's default
        /// value.
        /// </summary>
        private lanneTec.Document.Generators.DOCXGenerator.SectionTypes _PageOrientation;

        /// <summary>
        /// default Konstruktor für XML-Serialisierung
        /// </summary>
        public SectionItem() : base()
        {
        }

        /// <summary>
        /// Returns the mapped TreeNode-Type for this datastore-item
        /// </summary>
        public override Type GetNodeType()
        {
            // Sections map to a node type in the Branches namespace and can hold child nodes.
            return typeof(TreeNodes.Branches.SectionNode);
        }

        /// <summary>
        /// Erstellt einen neuen BaseNode(ableitung) mit der Referenz auf dieses BaseItem(ableitung)
        /// </summary>
        public override TreeNodes.BaseNode CreateNewReferenceNode()
        {
            var oNode = new TreeNodes.Branches.SectionNode();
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
                DisplayNameOrType = "%Abschnitt";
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

        /// <summary>
        /// The value is passed straight through to the DOCX generator's section type without any
        /// check.
        /// </summary>
        public lanneTec.Document.Generators.DOCXGenerator.SectionTypes PageOrientation
        {
            get
            {
                return _PageOrientation;
            }
            set
            {
                _PageOrientation = value;
            }
        }
    }
}
