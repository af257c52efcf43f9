/*
 * Branch node for a screen in the dialog tree. It refuses document building and defines which
 * nodes may sit directly inside a screen.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using lanneTec.Document;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using System;
using System.Collections.Generic;
using NLog;
using AuditData.TreeNodes.Contents;
using AuditData.TreeNodes.ClassElements;

namespace AuditData.TreeNodes.Branches

{
    [Serializable()]
    public sealed class ScreenNode : BaseBranchNode
    {
        [NonSerialized()]
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Internal, so only code in this assembly can create the node.
        /// </summary>
        internal ScreenNode()
        {
        }

        /// <summary>
        /// Always throws, so a document build must not reach a screen node.
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
            throw new System.Exception("Kein DOM-Element!");
        }


        public override Type GetItemType()
        {
            return typeof(ScreenItem);
        }

        internal override void SetItemReferenceHandler(System.Guid poItemKey, Handler.Datastore poDS, bool bAddNodeReference = true)
        {
            base.SetItemReferenceHandler<ScreenItem>(poItemKey, poDS, bAddNodeReference);
        }

        /// <summary>
        /// Accepted direct children are SegmentNode, PropertyOverloadTextNode, AnnotationNode,
        /// IfNode, ElseNode and IndividualizationRefNode. Also accepted are the class variable base
        /// type and the boolean, date-time, string and numeric variable types, each by exact type.
        /// Function node types are not in this list and are refused. When GetRealTreeParentNode
        /// yields another node, that node decides.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            BaseNode oRealTreeParentNode = GetRealTreeParentNode();
            if (oRealTreeParentNode.Equals(this))
            {
                if (poNodeType == typeof(SegmentNode))
                    return true;
                if (poNodeType == typeof(PropertyOverloadTextNode))
                    return true;
                if (poNodeType == typeof(AnnotationNode))
                    return true;
                if (poNodeType == typeof(IfNode))
                    return true;
                if (poNodeType == typeof(ElseNode))
                    return true;
                if (poNodeType == typeof(BaseClassVariableNode))
                    return true;
                if (poNodeType == typeof(BooleanVariableNode))
                    return true;
                if (poNodeType == typeof(DateTimeVariableNode))
                    return true;
                if (poNodeType == typeof(StringVariableNode))
                    return true;
                if (poNodeType == typeof(NumericVariableNode))
                    return true;
                if (poNodeType == typeof(IndividualizationRefNode))
                    return true;
                return false;
            }
            else
            {
                return oRealTreeParentNode.AppendAllowed(poNodeType);
            }
        }

        /// <summary>
        /// Typed view of the base item; the cast throws if a different item type is stored.
        /// </summary>
        public new ScreenItem Item
        {
            get { return (ScreenItem)base.Item; }
        }

        protected override NLog.Logger moLogger
        {
            get { return _moLogger; }
        }
    }
}
