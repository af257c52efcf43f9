using System;
using NLog;
using System.Xml.Serialization;

namespace AuditData.DatastoreItems.Branches
{

    /// <summary>
    /// Every tree-related member of this item throws, so it can still hold stored style data but
    /// can never appear as a node.
    /// </summary>
    [Serializable()]
    public sealed class OverloadStyleItem : BaseItem
    {

        /// <summary>
        /// Instanz vom NLog Logger
        /// </summary>
        private static Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// These fields keep the class's data shape for serialization even though the item can no
        /// longer be placed in a tree.
        /// </summary>
        private lanneTec.Document.Generators.DOCXGenerator.JustificationTypes _Justification;
        private string _ShadingName = "";
        private string _StyleName = "";

        /// <summary>
        /// default Konstruktor für XML-Serialisierung
        /// </summary>
        public OverloadStyleItem() : base()
        {
        }

        /// <summary>
        /// Returns the mapped TreeNode-Type for this datastore-item
        /// </summary>
        public override Type GetNodeType()
        {
            // Throws on every call, so no node type can ever be mapped for this item.
            throw new Exception("Die Klasse OverloadStyleItem darf nicht mehr verwendet werden!");
        }

        /// <summary>
        /// Erstellt einen neuen BaseNode(ableitung) mit der Referenz auf dieses BaseItem(ableitung)
        /// </summary>
        public override TreeNodes.BaseNode CreateNewReferenceNode()
        {
            // Throws on every call, so no reference node can be created for this item.
            throw new Exception("Die Klasse OverloadStyleItem darf nicht mehr verwendet werden!");
        }

        /// <summary>
        /// Name des Datastore-Elements, wenn kein Name definiert ist, wird stattdessen der Standardname der Klasse zurückgegeben
        /// </summary>
        /// <param name="pbDisplayItemType">
        /// wenn true wird der Typ des Elements auf deutsch zurückgegeben anstelle des Namens falls dieser definiert ist
        /// </param>
        public override string DisplayNameOrType(bool pbDisplayItemType = false)
        {
            // Throws even for a display label, so any code that lists item names must avoid this
            // type.
            throw new Exception("Die Klasse OverloadStyleItem darf nicht mehr verwendet werden!");
        }

        /// <summary>
        /// Standardname des verwendeten Stils aus der Stilarttabelle in Word
        /// </summary>
        [CustomAttributes.MultiEditEnabled()]
        public string ShadingName
        {
            get
            {
                return _ShadingName;
            }
            set
            {
                _ShadingName = value;
            }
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
        public lanneTec.Document.Generators.DOCXGenerator.JustificationTypes Justification
        {
            get
            {
                return _Justification;
            }
            // The setter discards the value, so Justification always keeps the enum's default.
            set
            {
            }
        }

        /// <summary>
        /// Instanz vom NLog Logger
        /// </summary>
        protected override NLog.Logger moLogger
        {
            get
            {
                // Throws on access, so any base-class code that logs through moLogger fails for
                // this item.
                throw new Exception("Die Klasse OverloadStyleItem darf nicht mehr verwendet werden!");
            }
        }
    }
}
