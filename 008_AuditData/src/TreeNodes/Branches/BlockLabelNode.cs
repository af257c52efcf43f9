using AuditData.TreeNodes.Contents;
using NLog;
using System;

namespace AuditData.TreeNodes.Branches
{
    /// <summary>
    /// Represents a node of type BlockLabel
    /// </summary>
    [Serializable()]
    public sealed class BlockLabelNode : BaseBranchNode
    {
        // Logger für den aktuellen Datentyp
        [NonSerialized()]
        private static Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Free group name for the label.
        /// </summary>
        private string _LabelGroupName;

        internal BlockLabelNode()
            : base()
        { }

        /// <summary>
        /// Baut die Beschriftung (Text aus dem Überladungstext) für das Beschriftungsverzeichnis ihrer Gruppe in den
        /// übergeordneten Container, auch wenn sie unter einer Tabelle oder einem Diagramm steht
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, lanneTec.Document.DOM poDOM, lanneTec.Document.Containers.StructureContainer poParentStructureContainer, lanneTec.Document.Blocks.Block poBlock, bool pbBuildClassElementsAsTextReferences, System.Collections.Generic.List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
            if (poDOM.StartNodeCallback != null)
            {
                poDOM.StartNodeCallback(this);
            }

            if (IsHiddenInDocument())
            {
                return;
            }

            poParentStructureContainer.AddBlock(new lanneTec.Document.Blocks.TOFLabelBlock(OverloadText(), LabelGroupName, GetStyleAttributes(GetStyleName())));
        }

        // Implementierung für MustOverride von Basiklasse
        public override System.Type GetItemType()
        { return typeof(DatastoreItems.Branches.BlockLabelItem); }

        // Implementierung für MustOverride von Basisklasse
        internal override void SetItemReferenceHandler(Guid poItemKey, AuditData.Handler.Datastore poDS, bool bAddNodeReference = true)
        { SetItemReferenceHandler<DatastoreItems.Branches.BlockLabelItem>(poItemKey, poDS, bAddNodeReference); }

        /// <summary>
        /// Accepts annotations and overload texts directly; other types are decided by the real
        /// tree parent.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            // Parent ist aktueller Knoten
            BaseNode loBaseNode = this.GetRealTreeParentNode();
            if (loBaseNode.Equals(this) == true)
            {
                if (poNodeType == typeof(AuditData.TreeNodes.Contents.AnnotationNode)) { return true; }
                if (poNodeType == typeof(AuditData.TreeNodes.Branches.PropertyOverloadTextNode)) { return true; }

                return false;
            }

            // Operation an Parentknoten delegieren
            return loBaseNode.AppendAllowed(poNodeType);
        }

        public string LabelGroupName
        {
            get { return _LabelGroupName; }
            set { _LabelGroupName = value; }
        }

        /// <summary>
        /// Gibt eine typsichere Referenz auf die Item-Haupteigenschaft des Baumnode.
        /// </summary>
        public DatastoreItems.Branches.BlockLabelItem Item
        { get { return (DatastoreItems.Branches.BlockLabelItem)base.Item; } }

        protected override Logger moLogger
        {
            get { return _moLogger; }
        }
    }
}
