using System;
using AuditData.TreeNodes;
using ValbeTo;
using System.Xml.Serialization;
using AuditData.TreeNodes.Contents;

namespace AuditData.DatastoreItems.Contents
{
	/// <summary>
	/// item of a footnote
	/// </summary>
	[Serializable]
	public sealed class FootnoteItem : BaseItem
	{
		#region Constructor

		/// <summary>
		/// creates new instance of FootnoteItem 
		/// </summary>
		public FootnoteItem() : base()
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
			// Each item type returns its matching node type so the tree can build the right node
			// for it.
			return  typeof(FootnoteNode);
		}

		/// <summary>
		/// creates a new node
		/// </summary>
		/// <returns></returns>
		public override BaseNode CreateNewReferenceNode()
		{
			// Guid.Empty is passed as the key for the new node.
			return this.InitNewItemNode(new FootnoteNode(), Guid.Empty);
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
				// The % prefix marks the generic label used when no name is given; "Fußnote" is
				// German for footnote.
				lsReturnValue = "%Fußnote";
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

		/// <summary>
		/// There is one static logger for the class, shared by all instances.
		/// </summary>
		private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		#endregion

	}

}
