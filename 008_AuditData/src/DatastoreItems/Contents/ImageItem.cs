using System;
using ValbeTo;
using NLog;

namespace AuditData.DatastoreItems.Contents
{
    /// <summary>
    /// Image related class
    /// </summary>
    [Serializable()]
    public sealed class ImageItem : BaseItem
    {
        /// <summary>
        /// Instanz vom NLog Logger
        /// </summary>
        private static Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Height and Width start at zero until set; nothing here keeps them positive or in
        /// proportion.
        /// </summary>
        private double _Height;
        private double _Width;
        private string _IndividualizationModifyWinLogin;
        private System.DateTime _IndividualizationModifyDate;
        /// <summary>
        /// A non-null value here is what HasParagraphIndividualization reports as true.
        /// </summary>
        private BlockIndividualization _BlockIndividualization;

        public enum enHAllignment : int
        {
            ImageLeft = 1,
            ImageCenter = 2,
            ImageRight = 3
        }

        /// <summary>
        /// New images are centred horizontally unless told otherwise.
        /// </summary>
        private enHAllignment _HAllign = enHAllignment.ImageCenter;

        public enum enVAllignment : int
        {
            ImageTop = 1,
            ImageMiddle = 2,
            ImageBottom = 3
        }

        /// <summary>
        /// New images are aligned to the top unless told otherwise.
        /// </summary>
        private enVAllignment _VAllign = enVAllignment.ImageTop;

        /// <summary>
        /// default Konstruktor für XML-Serialisierung
        /// </summary>
        public ImageItem() : base()
        {
        }

        /// <summary>
        /// gibt zurück, ob zu diesem Datenpunkt eine ParagraphIndividualisierung vorhanden ist
        /// </summary>
        public bool HasParagraphIndividualization()
        {
            // Returns true only when BlockIndividualization is set; the local otherwise stays
            // false.
            bool HasParagraphIndividualization = false;
            HasParagraphIndividualization = false;
            if (_BlockIndividualization != null)
            {
                return true;
            }

            return HasParagraphIndividualization;
        }

        /// <summary>
        /// Returns the mapped TreeNode-Type for this datastore-item
        /// </summary>
        public override Type GetNodeType()
        {
            // The tree builds an ImageNode for this item; this type must match the node created in
            // CreateNewReferenceNode.
            return typeof(TreeNodes.Contents.ImageNode);
        }

        /// <summary>
        /// Erstellt einen neuen BaseNode(ableitung) mit der Referenz auf dieses BaseItem(ableitung)
        /// </summary>
        public override TreeNodes.BaseNode CreateNewReferenceNode()
        {
            var oNode = new TreeNodes.Contents.ImageNode();
            // An empty Guid is passed to InitNewItemNode, as for every content item.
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
            // A blank Name, or a request for the type, yields the placeholder label instead of the
            // name.
            if (string.IsNullOrWhiteSpace(Name) | pbDisplayItemType)
            {
                DisplayNameOrType = "%Image";
            }
            else
            {
                DisplayNameOrType = Name;
            }

            ValbeTo.Logging.TraceLeaveMethods();
            return DisplayNameOrType;
        }

        /// <summary>
        /// WindowsLogin des Users der die letzte Individualisierung durchgeführt hat
        /// </summary>
        public string IndividualizationModifyWinLogin
        {
            get
            {
                return _IndividualizationModifyWinLogin;
            }
            set
            {
                _IndividualizationModifyWinLogin = value;
            }
        }

        /// <summary>
        /// Zeitstempel der letzten Individualisierung
        /// </summary>
        public System.DateTime IndividualizationModifyDate
        {
            get
            {
                return _IndividualizationModifyDate;
            }
            set
            {
                _IndividualizationModifyDate = value;
            }
        }

        /// <summary>
        /// Auswahlliste
        /// </summary>
        public BlockIndividualization BlockIndividualization
        {
            get
            {
                return _BlockIndividualization;
            }
            set
            {
                _BlockIndividualization = value;
            }
        }

        /// <summary>
        /// Höhe des Bildes
        /// </summary>
        [CustomAttributes.MultiEditEnabled()]
        public double Height
        {
            get
            {
                return _Height;
            }
            set
            {
                _Height = value;
            }
        }

        /// <summary>
        /// Breite des Bildes
        /// </summary>
        [CustomAttributes.MultiEditEnabled()]
        public double Width
        {
            get
            {
                return _Width;
            }
            set
            {
                _Width = value;
            }
        }

        /// <summary>
        /// horizontal Ausrichtung
        /// </summary>
        public enHAllignment HAllign
        {
            get
            {
                return _HAllign;
            }
            set
            {
                _HAllign = value;
            }
        }

        /// <summary>
        /// vertikale Ausrichtung
        /// </summary>
        public enHAllignment VAllign
        {
            // VAllign is exposed with the horizontal enum type while stored as enVAllignment; both
            // casts keep the integer value, so 1, 2 and 3 map Top, Middle and Bottom to Left,
            // Center and Right.
            get
            {
                // The cast keeps the numeric value, so ImageMiddle (2) is returned as ImageCenter
                // (2).
                return (enHAllignment)_VAllign;
            }
            set
            {
                // Any integer passes through the cast unchecked; values outside 1 to 3 are stored
                // as they are.
                _VAllign = (enVAllignment)value;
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
