using System;
using AuditData.TreeNodes;
using ValbeTo;
using lanneTec.Document.Generators;

namespace AuditData.DatastoreItems.Contents
{
	/// <summary>
	/// column of a table with its format
	/// </summary>
	[Serializable]
	public sealed class TableColumnItem : BaseItem
	{
		#region private Variable

		/// <summary>
		/// With no explicit initializer, a new column starts with the enum's default value.
		/// </summary>
		DOCXGenerator.JustificationTypes _Justification;
		private string _StyleName = "";
		/// <summary>
		/// The default width is 10; the unit is whatever DOCXGenerator expects for column widths.
		/// </summary>
		private double _ColWidth = 10;

		#endregion

		#region Constructor

		/// <summary>
		/// creates new instance of TableColumnItem 
		/// </summary>
		public TableColumnItem() : base()
		{
		}

		#endregion

		#region Overrides

		/// <summary>
		/// Liefert die dem Item zugehörige Node-Class
		/// </summary>
		/// <returns></returns>
		public override Type GetNodeType()
		{
			return typeof(TreeNodes.Contents.TableColumnNode);
		}

		public override BaseNode CreateNewReferenceNode()
		{
			// Guid.Empty is passed as the key for the new node.
			return this.InitNewItemNode(new TreeNodes.Contents.TableColumnNode(), Guid.Empty);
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
				lsReturnValue = "%TableColumn";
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

		#region public Functions

		/// <summary>
		/// Formatvorlage der Spalte
		/// </summary>
		public string StyleName
		{
			get
			{
				return _StyleName;
			}
			set
			{
				// An empty style name is the default.
				_StyleName = value;
			}
		}

		/// <summary>
		/// Ausrichtung der Spalte
		/// </summary>
		public DOCXGenerator.JustificationTypes Justification
		{
			get
			{
				return _Justification;
			}
			set
			{
				_Justification = value;
			}
		}

		/// <summary>
		/// Breite der Spalte
		/// </summary>
		public double ColWidth
		{
			get
			{
				return _ColWidth;
			}
			set
			{
				_ColWidth = value;
			}
		}

		#endregion

		#region Logging

		private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		#endregion

	}
}
