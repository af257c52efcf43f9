/*
 * Root of the parameter tree, which takes only the listed variable and function node types and
 * refuses document building.
 */
using AuditData.Handler;
using AuditData.TreeNodes.ClassElements;
using lanneTec.Document;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using System;
using System.Collections.Generic;
using NLog;

namespace AuditData.TreeNodes.Branches
{
    /// <summary>
    /// Schnittstellen für Vorlagen
    /// </summary>
    [Serializable()]
    public sealed class ParameterTreeRootNode : BaseTreeRootNode
    {
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        public ParameterTreeRootNode() : base()
        {
        }

        public ParameterTreeRootNode(BaseTree poTree) : base(poTree)
        {
        }

        /// <summary>
        /// Always throws, so a document build must not descend into the parameter tree.
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, DOM poDOM, StructureContainer poParentStructureContainer, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
            // Nothing
            throw new System.Exception("Kein DOM-Element!");
        }


        /// <summary>
        /// The type returned here matches the generic argument used by SetItemReferenceHandler
        /// below.
        /// </summary>
        public override Type GetItemType()
        {
            return typeof(DatastoreItems.Branches.ParameterRootItem);
        }

        internal override void SetItemReferenceHandler(System.Guid poItemKey, Handler.Datastore poDS, bool bAddNodeReference = true)
        {
            base.SetItemReferenceHandler<DatastoreItems.Branches.ParameterRootItem>(poItemKey, poDS, bAddNodeReference);
        }

        /// <summary>
        /// Unlike most roots here, this does not consult GetRealTreeParentNode; the answer depends
        /// only on the type. The two base class element types, and the string, numeric, date-time
        /// and boolean variable and function types, return true. Every other type gets false.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            bool bAppendAllowed = false;

            bAppendAllowed = false;
            // Exact type equality means that a subclass of BaseClassVariableNode that is not in
            // this list is refused.
            if (poNodeType == typeof(BaseClassVariableNode))
                return true;
            if (poNodeType == typeof(BaseClassFunctionNode))
                return true;
            if (poNodeType == typeof(StringVariableNode))
                return true;
            if (poNodeType == typeof(NumericVariableNode))
                return true;
            if (poNodeType == typeof(DateTimeVariableNode))
                return true;
            if (poNodeType == typeof(BooleanVariableNode))
                return true;
            if (poNodeType == typeof(StringFunctionNode))
                return true;
            if (poNodeType == typeof(DateTimeFunctionNode))
                return true;
            if (poNodeType == typeof(BooleanFunctionNode))
                return true;
            if (poNodeType == typeof(NumericFunctionNode))
                return true;
            return bAppendAllowed;
        }

        /// <summary>
        /// Typed view of the base item; the cast throws if a different item type is stored.
        /// </summary>
        public new DatastoreItems.Branches.ParameterRootItem Item
        {
            get { return (DatastoreItems.Branches.ParameterRootItem)base.Item; }
        }

        protected override NLog.Logger moLogger
        {
            get { return _moLogger; }
        }
    }
}
