using System;
using System.Collections.Generic;
using NLog;
using System.Xml.Serialization;
using ValbeTo;
using lanneTec.Document.Generators;
using ExpressionEvaluator.Deklarations.Classes;

namespace AuditData.DatastoreItems.Branches
{
    /// <summary>
    /// Revision item; it records deletion state, who changed it and when, an optional source node
    /// key and a list of adaptions.
    /// </summary>
    [Serializable()]
    public sealed class AdaptionParagraphItem : BaseItem
    {

        /// <summary>
        /// Instanz vom NLog Logger
        /// </summary>
        private static Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Deleted revisions keep their item; this flag carries the state rather than removing it.
        /// </summary>
        private bool _Deleted = false;
        private string _ModifyWinLogin;
        /// <summary>
        /// DateTime.MinValue stands for a revision that has never been modified.
        /// </summary>
        private DateTime _ModifyDate = DateTime.MinValue;
        /// <summary>
        /// Guid.Empty means the revision is not derived from an outline node; any other value marks
        /// it as derived from one.
        /// </summary>
        private Guid _OriginalDocumentNodeKey = Guid.Empty;
        /// <summary>
        /// Null until assigned; callers must check before iterating, because no empty list is
        /// created here.
        /// </summary>
        private List<DatastoreItems.Adaptions.BaseAdaption> _Adaptions;

        /// <summary>
        /// default Konstruktor für XML-Serialisierung
        /// </summary>
        public AdaptionParagraphItem() : base()
        {
        }

        /// <summary>
        /// Erstellt einen neuen BaseNode(ableitung) mit der Referenz auf dieses BaseItem(ableitung)
        /// </summary>
        public override TreeNodes.BaseNode CreateNewReferenceNode()
        {
            var oNode = new TreeNodes.Branches.AdaptionParagraphNode();
            // An empty Guid is passed to InitNewItemNode, so no specific key is supplied by this
            // call.
            return InitNewItemNode(oNode, default(Guid));
        }

        /// <summary>
        /// Returns the mapped TreeNode-Type for this datastore-item
        /// </summary>
        public override Type GetNodeType()
        {
            // This type must match the node created in CreateNewReferenceNode.
            return typeof(TreeNodes.Branches.AdaptionParagraphNode);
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
                DisplayNameOrType = "%Ueberarbeitung";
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
        /// gibt an, ob die Anpassung gelöscht wurde
        /// </summary>
        public bool DeletedState
        {
            get
            {
                return _Deleted;
            }
            set
            {
                _Deleted = value;
            }
        }

        /// <summary>
        /// WindowsLogin des Users der die letzte Änderung durchgeführt hat
        /// </summary>
        public string ModifyWinLogin
        {
            get
            {
                return _ModifyWinLogin;
            }
            set
            {
                _ModifyWinLogin = value;
            }
        }

        /// <summary>
        /// Zeitstempel der letzten Änderung
        /// </summary>
        public DateTime ModifyDate
        {
            get
            {
                return _ModifyDate;
            }
            set
            {
                _ModifyDate = value;
            }
        }

        /// <summary>
        /// der OringinalNodeKey, wenn die Überarbeitung aus einem Knoten in der Fuga entsteht.
        /// Das ist darüber hinaus auch ein Kennzeichen dafür, dass es nicht an der Textpassage hängt sondern 
        /// aus einem Fuga-Knoten entstanden ist
        /// </summary>
        public Guid OriginalDocumentNodeKey
        {
            get
            {
                return _OriginalDocumentNodeKey;
            }
            set
            {
                _OriginalDocumentNodeKey = value;
            }
        }

        /// <summary>
        /// die Anpassungen, wenn der AdaptionParagraph aus einem st_Ausdruck erstellt wurde
        /// </summary>
        public List<DatastoreItems.Adaptions.BaseAdaption> Adaptions
        {
            // The getter returns the stored list itself, so changes a caller makes to it affect
            // this item.
            get
            {
                return _Adaptions;
            }
            set
            {
                _Adaptions = value;
            }
        }

    }
}
