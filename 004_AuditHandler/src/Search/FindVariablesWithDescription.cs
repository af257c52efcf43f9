/*
 * Search filter that reports class variables with a non-empty description and returns that
 * description as the find text.
 */
using System;
using AuditData.Serializer;
using AuditData.DatastoreItems;
using AuditData.TreeNodes;
using AuditData.DatastoreItems.ClassElements;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Branches;
using AuditData.DatastoreItems.Branches;

namespace AuditHandler.Search
{
	public sealed class FindVariablesWithDescription : BaseSearchSettings
	{
		public override string GetSearchShortDescription() { return "Werte die Optional sein sollten"; }
		/// <summary>
		/// Der Hilfetext zur Suche
		/// </summary>
		/// <returns></returns>
		public override string GetTooltipInfo()
		{
			return GetSearchShortDescription() + this.GetTootipTimeExtension();
		}
		public override string GetSearchImageName() { return "variable"; }

		public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
		{
			bool lbResult = false;
			// The find text is reset to empty before the checks, so a miss always returns an empty
			// text.
			rsFindText = "";
			lbResult = false;
			if (poItemToCheck is BaseClassVariableItem)
			{
				var loVariable = (BaseClassVariableItem)poItemToCheck;
				if (loVariable.Description != null)
				{
					// Null is already excluded above, so this test rejects only the empty string;
					// whitespace-only text still matches.
					if (!String.IsNullOrEmpty(loVariable.Description))
					{
						rsFindText = loVariable.Description;
						lbResult = true;
					}
				}
			}

			return lbResult;
		}

	}
}
