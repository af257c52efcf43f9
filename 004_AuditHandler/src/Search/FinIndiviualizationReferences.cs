/*
 * Search filter that reports every IndividualizationRefItem it is given and no other item. It
 * never writes the find text, so a hit carries no message of its own.
 */
using AuditData.DatastoreItems;
using AuditData.TreeNodes;
using AuditData.DatastoreItems.Contents;
using AuditData.TreeNodes.Contents;
using AuditData.TreeNodes.ClassElements;
using AuditData.DatastoreItems.ClassElements;
using AuditData.Serializer;
using AuditData.DatastoreItems.Branches;
using AuditData.TreeNodes.Branches;
using AuditData;

namespace AuditHandler.Search
{
	public sealed class FinIndiviualizationReferences : BaseSearchSettings
	{


		public override string GetSearchShortDescription() { return "Überarbeitungsreferenzen"; }
		/// <summary>
		/// Der Hilfetext zur Suche
		/// </summary>
		/// <returns></returns>
		public override string GetTooltipInfo()
		{
			return GetSearchShortDescription() + this.GetTootipTimeExtension();
		}
		public override string GetSearchImageName() { return "keyboard"; }

		public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
		{
			// The match is decided by a plain type test; the temp path and the item's contents
			// play no part.
			if (poItemToCheck is IndividualizationRefItem)
			{
				return true;
			}


			return false;
		}
	}
}
