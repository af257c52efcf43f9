/*
 * Node for a single chart data point whose item type is ChartDatapointItem. It writes nothing into
 * the document itself, and the only children it accepts directly are overload text nodes.
 */
using AuditData.Handler;
using AuditData.TreeNodes.Contents;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using lanneTec.Document.Elements;
using NLog;
using System;
using System.Collections.Generic;

namespace AuditData.TreeNodes.Branches
{
    /// <summary>
    /// Represents a node of type ChartDatapoint
    /// </summary>
    [Serializable()]
    public sealed class ChartDatapointNode : BaseBranchNode
    {
        // Logger für den aktuellen Datentyp
        [NonSerialized()]
        private static Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        // Konstruktoren
        // -------------
        internal ChartDatapointNode()
            : base()
        { }


        /// <summary>
        /// Intentionally empty, so a data point adds no block of its own when the document is
        /// built.
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, lanneTec.Document.DOM poDOM, lanneTec.Document.Containers.StructureContainer poParentStructureContainer, lanneTec.Document.Blocks.Block poBlock, bool pbBuildClassElementsAsTextReferences, System.Collections.Generic.List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {

        }

        // Methoden
        // --------
        // Implementierung für MustOverride von Basiklasse
        public override System.Type GetItemType()
        {
            return typeof(DatastoreItems.Branches.ChartDatapointItem);
        }

        // Implementierung für MustOverride von Basisklasse
        internal override void SetItemReferenceHandler(Guid poItemKey, AuditData.Handler.Datastore poDS, bool bAddNodeReference = true)
        { SetItemReferenceHandler<DatastoreItems.Branches.ChartDatapointItem>(poItemKey, poDS, bAddNodeReference); }

        /// <summary>
        /// When GetRealTreeParentNode returns the node itself, its own rule applies: only
        /// PropertyOverloadTextNode may be appended. Otherwise the decision is passed on to that
        /// parent.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {


            // Parent ist aktueller Knoten
            BaseNode loBaseNode = GetRealTreeParentNode();
            if (loBaseNode.Equals(this) == true)
            {
                // Overload text is the only child type accepted at this level; every other type
                // returns false.
                if (poNodeType == typeof(AuditData.TreeNodes.Branches.PropertyOverloadTextNode)) { return true; }
                return false;
            }

            // Operation an Parentknoten delegieren
            return loBaseNode.AppendAllowed(poNodeType);
        }


        /// <summary>
        /// Gibt eine typsichere Referenz auf die Item-Haupteigenschaft des Baumnode.
        /// </summary>
        public DatastoreItems.Branches.ChartDatapointItem Item
        { get { return (DatastoreItems.Branches.ChartDatapointItem)base.Item; } }

        /// <summary>
        /// Hands the class-wide logger to the base class.
        /// </summary>
        protected override Logger moLogger
        {
            get { return _moLogger; }
        }
    }
}
