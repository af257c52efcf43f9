/*
 * Represents a list block in the item tree. It stores a style name, an automatic-spacing flag, a
 * list of class-element items, and an optional BlockIndividualization with login and date fields.
 * ListNode is its tree node type, and the label falls back to "%Liste".
 */
using NLog;
using System;
using ValbeTo;
using AuditData.CustomAttributes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes;
using System.Collections.Generic;
using AuditData.DatastoreItems.ClassElements;

namespace AuditData.DatastoreItems.Branches
{
	[Serializable]
	public sealed class ListItem : BaseItem
	{
		private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		protected override NLog.Logger moLogger
		{
			get
			{
				return _moLogger;
			}
		}

		/// <summary>
		/// _Items starts null, not empty, so readers see null until a list is assigned.
		/// </summary>
		private List<BaseClassElementItem> _Items;
		private string _StyleName = "";
		private bool _AutomaticSpacing = true;
		private string _IndividualizationModifyWinLogin;
		private DateTime _IndividualizationModifyDate;
		private BlockIndividualization _BlockIndividualization;

		public ListItem()
		{
		}

		public string StyleName
		{
			get
			{
				return this._StyleName;
			}
			set
			{
				this._StyleName = value;
			}
		}

		/// <summary>
		/// Returns true only when BlockIndividualization is set; nothing else on the item is
		/// checked.
		/// </summary>
		public bool HasParagraphIndividualization()
		{
			bool result = false;
			result = false;
			if (this._BlockIndividualization != null)
			{
				return true;
			}
			return result;
		}

		public override Type GetNodeType()
		{
			return typeof(ListNode);
		}

		public override BaseNode CreateNewReferenceNode()
		{
			return this.InitNewItemNode(new ListNode(), new Guid());
		}

		/// <summary>
		/// For example, Name "Risks" yields "Risks", but yields "%Liste" when pbDisplayItemType is
		/// true. A blank or null Name always yields "%Liste".
		/// </summary>
		public override string DisplayNameOrType(bool pbDisplayItemType = false)
		{
			Logging.TraceEnterMethods();
			string local;
			if (string.IsNullOrWhiteSpace(base.Name) || pbDisplayItemType)
			{
				local = "%Liste";
			}
			else
			{
				local = base.Name;
			}
			Logging.TraceLeaveMethods();
			return local;
		}

		public List<BaseClassElementItem> Items
		{
			get
			{
				return this._Items;
			}
			set
			{
				this._Items = value;
			}
		}

		public string IndividualizationModifyWinLogin
		{
			get
			{
				return this._IndividualizationModifyWinLogin;
			}
			set
			{
				this._IndividualizationModifyWinLogin = value;
			}
		}

		public DateTime IndividualizationModifyDate
		{
			get
			{
				return this._IndividualizationModifyDate;
			}
			set
			{
				this._IndividualizationModifyDate = value;
			}
		}

		/// <summary>
		/// Setting this leaves the login and date properties above unchanged.
		/// </summary>
		public BlockIndividualization BlockIndividualization
		{
			get
			{
				return this._BlockIndividualization;
			}
			set
			{
				this._BlockIndividualization = value;
			}
		}

		/// <summary>
		/// Defaults to true, and it is the only property in this class marked MultiEditEnabled.
		/// </summary>
		[MultiEditEnabled()]
		public bool AutomaticSpacing
		{
			get
			{
				return this._AutomaticSpacing;
			}
			set
			{
				this._AutomaticSpacing = value;
			}
		}

	}
}
