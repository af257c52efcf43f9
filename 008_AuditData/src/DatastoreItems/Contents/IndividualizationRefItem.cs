using System;
using AuditData.TreeNodes;
using ValbeTo;
using AuditData.TreeNodes.Contents;

namespace AuditData.DatastoreItems.Contents
{
	/// <summary>
	/// item of a reference to an individualization block
	/// </summary>
	[Serializable]
	public sealed class IndividualizationRefItem : BaseItem
	{
		/// <summary>
		/// Guid.Empty until it is assigned, so a new reference points at no block.
		/// </summary>
		private Guid _BlockElementKey;
		#region Constructor

		/// <summary>
		/// creates new instance of IndividualizationRefItem 
		/// </summary>
		public IndividualizationRefItem() : base()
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
			return typeof(IndividualizationRefNode);
		}

		/// <summary>
		/// creates a new node
		/// </summary>
		/// <returns></returns>
		public override BaseNode CreateNewReferenceNode()
		{
			// Guid.Empty is passed as the key for the new node; BlockElementKey is a separate
			// value.
			return this.InitNewItemNode(new IndividualizationRefNode(), Guid.Empty);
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
				// The % prefix marks the generic label used when no name is given.
				lsReturnValue = "%IndividualizationReference";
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

		#region public Properties

		/// <summary>
		/// Blockidentifikator auf den das Logische Element zeigt
		/// </summary>
		public Guid BlockElementKey
		{
			get
			{
				return _BlockElementKey;
			}
			set
			{
				// Not checked on assignment; any Guid is accepted.
				_BlockElementKey = value;
			}
		}

		#endregion

		#region Logging

		private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		#endregion

	}

}
