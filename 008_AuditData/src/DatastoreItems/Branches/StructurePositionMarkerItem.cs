/*
 * Represents a structure position marker in the item tree, with no fields of its own. It maps to
 * StructurePositionMarkerNode and labels itself "%Ordner" when unnamed.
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
	public sealed class StructurePositionMarkerItem : BaseItem
    {
		private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		protected override NLog.Logger moLogger
		{
			get
			{
				return _moLogger;
			}
		}

		public StructurePositionMarkerItem()
        {
        }

        public override Type GetNodeType()
        {
            return typeof(StructurePositionMarkerNode);
        }

        /// <summary>
        /// Builds a StructurePositionMarkerNode and hands it, with new Guid(), to InitNewItemNode.
        /// </summary>
        public override BaseNode CreateNewReferenceNode()
        {
            return this.InitNewItemNode(new StructurePositionMarkerNode(), new Guid());
        }

        /// <summary>
        /// A null, empty or whitespace Name, or pbDisplayItemType set to true, gives "%Ordner"; any
        /// other Name is returned as it is.
        /// </summary>
        public override string DisplayNameOrType(bool pbDisplayItemType = false)
        {
            Logging.TraceEnterMethods();
            string local;
            if (string.IsNullOrWhiteSpace(base.Name) || pbDisplayItemType)
            {
                local = "%Ordner";
            }
            else
            {
                local = this.Name;
            }
            Logging.TraceLeaveMethods();
            return local;
        }
    }
}
