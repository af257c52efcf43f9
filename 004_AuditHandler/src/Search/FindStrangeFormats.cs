using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.DatastoreItems.Contents;
using AuditData.DatastoreItems.enums;
using AuditData.DictionaryHandling;
using AuditData.DictionaryHandling.Serializer.Types;
using AuditData.Serializer;
using AuditData.Serializer.Types;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Contents;

namespace AuditHandler.Search
{
	/// <summary>
	/// Search filter with a description, tooltip and image only; matching comes from
	/// BaseSearchSettings.
	/// </summary>
	public sealed class FindStrangeFormats : BaseSearchSettings
	{
		/// <summary>
		/// The tooltip is built from this text plus the time extension.
		/// </summary>
		public override string GetSearchShortDescription() { return "Auffällige Formatangaben"; }
		/// <summary>
		/// Der Hilfetext zur Suche
		/// </summary>
		/// <returns></returns>
		public override string GetTooltipInfo()
		{
			return GetSearchShortDescription() + this.GetTootipTimeExtension();
		}
		public override string GetSearchImageName() { return "variable"; }
	}
}
