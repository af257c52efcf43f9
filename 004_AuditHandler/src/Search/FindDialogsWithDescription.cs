/*
 * Search filter that reports dialogs (ScreenItem) with a non-empty description, and shows that
 * description as the find text.
 */
using System;
using AuditData.Serializer;
using AuditData.DatastoreItems;
using AuditData.TreeNodes;
using AuditData.DatastoreItems.Contents;
using AuditData.TreeNodes.Contents;
using AuditData.TreeNodes.Branches;
using AuditData.DatastoreItems.Branches;
using AuditData;

namespace AuditHandler.Search
{
	public sealed class FindDialogsWithDescription : BaseSearchSettings
	{


		public override string GetSearchShortDescription() { return "Dialoge mit Beschreibungen"; }
		/// <summary>
		/// Der Hilfetext zur Suche
		/// </summary>
		/// <returns></returns>
		public override string GetTooltipInfo()
		{
			return GetSearchShortDescription() + this.GetTootipTimeExtension();
		}
		public override string GetSearchImageName() { return "screen"; }
		public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
		{
			if (poItemToCheck is ScreenItem)
			{
				// A null or empty description is skipped; a description made only of spaces still
				// counts as a hit.
				if (!String.IsNullOrEmpty(poItemToCheck.Description))
				{
					// The full description is passed on unchanged, so a long text appears as it
					// stands.
					rsFindText = poItemToCheck.Description;
					return true;
				}
			}
			return false;
		}
	}
}
