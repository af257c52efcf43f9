using System;
using ValbeTo;
using System.Xml.Serialization;
using NLog;

namespace AuditData.DatastoreItems.Branches
{
    /// <summary>
    /// Item für eine Word-Stilart Überladung
    /// </summary>
    [Serializable()]
    public sealed class DocumentStyleOverloadItem : BaseItem
    {

        /// <summary>
        /// Instanz vom NLog Logger
        /// </summary>
        private static Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Unless set, Justification stays at the default value of the generator's enum.
        /// </summary>
        private lanneTec.Document.Generators.DOCXGenerator.JustificationTypes _Justification;
        /// <summary>
        /// StyleName starts as an empty string, not null, so callers can read it without a null
        /// check until a null is assigned.
        /// </summary>
        private string _StyleName = "";

        /// <summary>
        /// default Konstruktor für XML-Serialisierung
        /// </summary>
        public DocumentStyleOverloadItem() : base()
        {
        }

        /// <summary>
        /// Returns the mapped TreeNode-Type for this datastore-item
        /// </summary>
        public override Type GetNodeType()
        {
            // The tree builds a DocumentStyleOverloadNode for this item; this type must match the
            // node created in CreateNewReferenceNode.
            return typeof(TreeNodes.Branches.DocumentStyleOverloadNode);
        }

        /// <summary>
        /// Erstellt einen neuen BaseNode(ableitung) mit der Referenz auf dieses BaseItem(ableitung)
        /// </summary>
        public override TreeNodes.BaseNode CreateNewReferenceNode()
        {
            var oNode = new TreeNodes.Branches.DocumentStyleOverloadNode();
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
                // Placeholder label for a style overload, marked by the leading percent sign.
                DisplayNameOrType = "%Formatüberladung";
            }
            else
            {
                DisplayNameOrType = Name;
            }

            ValbeTo.Logging.TraceLeaveMethods();
            return DisplayNameOrType;
        }

        /// <summary>
        /// Standardname des verwendeten Stils aus der Stilarttabelle in Word
        /// </summary>
        [CustomAttributes.MultiEditEnabled()]
        public string StyleName
        {
            get
            {
                return _StyleName;
            }
            set
            {
                _StyleName = value;
            }
        }

        /// <summary>
        /// Gibt an, wie der Textkörper in Word ausgerichtet werden soll (z. B. rechts, links oder zentriert).
        /// </summary>
        [CustomAttributes.MultiEditEnabled()]
        public lanneTec.Document.Generators.DOCXGenerator.JustificationTypes Justification
        {
            get
            {
                return _Justification;
            }
            set
            {
                _Justification = value;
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
