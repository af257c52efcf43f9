/*
 * Node holding a DocumentStyleOverloadItem. It adds nothing to the document when BuildDOM runs and
 * accepts no child nodes, so it only links its item into the tree.
 */
using System;
using System.Collections.Generic;
using AuditData.Handler;

using System.Xml.Serialization;
using AuditData.DatastoreItems.Branches;
using AuditData.TreeNodes.ClassElements;
using lanneTec.Document.Blocks;
using lanneTec.Document.Containers;
using lanneTec.Document.Elements;
using AuditData.TreeNodes.Contents;
using NLog;

namespace AuditData.TreeNodes.Branches
{
    /// <summary>
    /// Represents a node of type overloaded DocumentStyle.
    /// </summary>
    [Serializable()]
    public sealed class DocumentStyleOverloadNode : BaseBranchNode
    {
        // Logger für den aktuellen Datentyp
        [NonSerialized()]
        private static Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Internal constructor, so instances are created only within this assembly.
        /// </summary>
        internal DocumentStyleOverloadNode()
            : base()
        { }

        /// <summary>
        /// Tells the base class which datastore item type this node refers to.
        /// </summary>
        public override System.Type GetItemType()
        { return typeof(DatastoreItems.Branches.DocumentStyleOverloadItem); }

        // Implementierung für MustOverride von Basisklasse
        internal override void SetItemReferenceHandler(Guid poItemKey, AuditData.Handler.Datastore poDS, bool bAddNodeReference = true)
        { SetItemReferenceHandler<DatastoreItems.Branches.DocumentStyleOverloadItem>(poItemKey, poDS, bAddNodeReference); }

        #region BuildDocument

        /// <summary>
        /// Intentionally empty; a style overload produces no block when the document is built.
        /// </summary>
        public override void BuildDOM(bool pbIgnoreSwitches, lanneTec.Document.DOM poDOM, lanneTec.Document.Containers.StructureContainer poParentStructureContainer, lanneTec.Document.Blocks.Block poBlock, bool pbBuildClassElementsAsTextReferences, System.Collections.Generic.List<BaseNode> poMarkupNodes, Type poADNodeStopType = null)
        {
        }

        #endregion

        /// <summary>
        /// No child node of any type may be appended.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            return false;
        }

        /// <summary>
        /// Gibt eine typsichere Referenz auf die Item-Haupteigenschaft des Baumnode.
        /// </summary>
        public DatastoreItems.Branches.DocumentStyleOverloadItem Item
        { get { return (DatastoreItems.Branches.DocumentStyleOverloadItem)base.Item; } }

        /// <summary>
        /// Hands the class-wide logger to the base class.
        /// </summary>
        protected override Logger moLogger
        {
            get { return _moLogger; }
        }
    }
}
