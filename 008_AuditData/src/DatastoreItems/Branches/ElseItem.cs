/*
 * Represents the else branch in the item tree. It has no fields of its own, maps to ElseNode, and
 * labels itself "%Sonst" when unnamed.
 */
using System;
using NLog;
using ValbeTo;
using AuditData.CustomAttributes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes;

namespace AuditData.DatastoreItems.Branches
{
    [Serializable]
    public sealed class ElseItem : BaseItem
    {
        private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();
        protected override NLog.Logger moLogger
        {
            get
            {
                return _moLogger;
            }
        }

        public ElseItem()
        {
        }

        public override Type GetNodeType()
        {
            return typeof(ElseNode);
        }

        /// <summary>
        /// Builds an ElseNode and hands it, with new Guid(), to InitNewItemNode.
        /// </summary>
        public override BaseNode CreateNewReferenceNode()
        {
            return this.InitNewItemNode(new ElseNode(), new Guid());
        }

        /// <summary>
        /// Falls back to "%Sonst" for a null, empty or whitespace Name, or whenever
        /// pbDisplayItemType is true.
        /// </summary>
        public override string DisplayNameOrType(bool pbDisplayItemType = false)
        {
            Logging.TraceEnterMethods();
            string local;
            if (string.IsNullOrWhiteSpace(base.Name) || pbDisplayItemType)
            {
                local = "%Sonst";
            }
            else
            {
                local = base.Name;
            }
            Logging.TraceLeaveMethods();
            return local;
        }
    }
}
