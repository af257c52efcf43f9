/*
 * Search filter that reports text variables with a non-blank value list that is not shown as a
 * dropdown and contains no single ampersand. The list itself is shown as the find text.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.DatastoreItems.Contents;
using AuditData.Serializer;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Contents;
using System;
using System.Linq;

namespace AuditHandler.Search
{
	public sealed class FindVarsMissingListShortcuts : BaseSearchSettings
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
			rsFindText = "";
			lbResult = false;
			if (poItemToCheck is StringVariableItem)
			{
				StringVariableItem loVariable = (StringVariableItem)poItemToCheck;
				if (!loVariable.ValueListAsDropdown)
				{
					if (!String.IsNullOrEmpty(loVariable.DefaultValueList.Trim()))
					{
						// Doubled ampersands are replaced first so that they do not count. For
						// example, "A&&B;C" becomes "A%%B;C", has no '&' left and matches, while
						// "&Ja;&Nein" keeps its '&' and is not reported.
						if (!loVariable.DefaultValueList.Replace("&&", "%%").Contains("&"))
						{
							rsFindText = loVariable.DefaultValueList;
							lbResult = true;
						}
					}
				}
			}

			return lbResult;
		}

	}
}
