using System;
using AuditData.TreeNodes;
using ValbeTo;
using AuditData.TreeNodes.Contents;
using AuditData.TreeNodes.Branches;

namespace AuditData.DatastoreItems.Contents
{
	/// <summary>
	/// item of a table of captions
	/// </summary>
	[Serializable]
	public sealed class TofItem : BaseItem
	{
		#region Constructor

		/// <summary>
		/// creates new instance of TofItem 
		/// </summary>
		public TofItem() : base()
		{
		}

		#endregion

		#region Overrides

		/// <summary>
		/// Liefert die dem Item zugehörige Node-Class
		/// </summary>
		/// <returns></returns>
		public override System.Type GetNodeType()
		{
			// Item and node types are paired one to one.
			return typeof(TofNode);
		}

		/// <summary>
		/// creates a new node
		/// </summary>
		/// <returns></returns>
		public override BaseNode CreateNewReferenceNode()
		{
			// Guid.Empty is passed as the key for the new node.
			return this.InitNewItemNode(new TofNode(), Guid.Empty);
		}

		/// <summary>
		/// return display string for tree view and property window name info
		/// </summary>
		/// <param name="pbDisplayItemType">if true always item and no names are shown</param>
		/// <returns></returns>
		public override string DisplayNameOrType(bool pbDisplayItemType = false)
		{
			String lsReturnValue = null;
			Logging.TraceEnterMethods();  // wenn TraceOn, dann wird ein Logeitrag geschrieben, wenn verlassen wird 
			if (String.IsNullOrWhiteSpace(this.Name) || pbDisplayItemType)
			{
				// The % prefix marks the generic label used when no name is given; the German text
				// means list of captions.
				lsReturnValue = "%Beschriftungsverzeichnis";
			}
			else
			{
				lsReturnValue = this.Name;
			}
			Logging.TraceLeaveMethods();  // wenn TraceOn, dann wird ein Logeitrag geschrieben, wenn verlassen wird 
			return lsReturnValue;
		}

		/// <summary>
		/// Logger
		/// </summary>
		protected override NLog.Logger moLogger
		{
			get
			{
				return _moLogger;
			}
		}

		#endregion

		#region Logging

		private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		#endregion

	}

}
