/*
 * Branch node that adds a TOFBlock for its label group to the document and accepts only
 * annotations as direct children.
 */
using AuditData.DatastoreItems.Contents;
using AuditData.TreeNodes.Contents;
using System;

namespace AuditData.TreeNodes.Branches
{
    [Serializable()]
    public sealed class TofNode : BaseBranchNode
    {

        [NonSerialized()]
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Null until the LabelGroupName setter is called; BuildDOM passes it to TOFBlock
        /// unchanged.
        /// </summary>
        private string _LabelGroupName;



        internal TofNode() : base() { }

        /// <summary>
        /// Baut das Beschriftungsverzeichnis der Beschriftungsgruppe dieses Knotens in den übergeordneten Container
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, lanneTec.Document.DOM poDOM, lanneTec.Document.Containers.StructureContainer poParentStructureContainer, lanneTec.Document.Blocks.Block poBlock, bool pbBuildClassElementsAsTextReferences, System.Collections.Generic.List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
            // The start callback runs before the hidden check, so it is called for hidden nodes
            // too.
            if (poDOM.StartNodeCallback != null)
            {
                poDOM.StartNodeCallback(this);
            }

            // A hidden node adds nothing and leaves the container unchanged.
            if (IsHiddenInDocument())
            {
                return;
            }

            // The block gets the style attributes for the style named by GetStyleName. It is added
            // to the parent container, not to poBlock.
            poParentStructureContainer.AddBlock(new lanneTec.Document.Blocks.TOFBlock(LabelGroupName, GetStyleAttributes(GetStyleName())));
        }

        public override System.Type GetItemType()
        {
            return typeof(TofItem);
        }

        internal override void SetItemReferenceHandler(Guid poItemKey, Handler.Datastore poDS, bool bAddNodeReference = true)
        {
            base.SetItemReferenceHandler<TofItem>(poItemKey, poDS, bAddNodeReference);
        }

        /// <summary>
        /// At its own level only AnnotationNode is accepted, by exact type. Otherwise the result of
        /// GetRealTreeParentNode decides.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            BaseNode oRealTreeParentNode = GetRealTreeParentNode();
            if (oRealTreeParentNode.Equals(this))
            {
                if (poNodeType == typeof(AnnotationNode))
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            else
            {
                return oRealTreeParentNode.AppendAllowed(poNodeType);
            }
        }

        public new TofItem Item
        {
            get
            {
                return (TofItem)base.Item;
            }
        }

        protected override NLog.Logger moLogger
        {
            get { return _moLogger; }
        }

        public string LabelGroupName { get => _LabelGroupName; set => _LabelGroupName = value; }
    }
}
