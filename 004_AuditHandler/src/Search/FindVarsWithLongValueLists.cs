/*
 * Search filter that reports text variables whose non-blank value list has more than three entries
 * and is neither shown as a dropdown nor limited to the list. The list is shown as the find text.
 */
using System;
using System.Linq;
using AuditData.Serializer;
using AuditData.DatastoreItems;
using AuditData.TreeNodes;
using AuditData.DatastoreItems.ClassElements;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Branches;
using AuditData.DatastoreItems.Branches;

namespace AuditHandler.Search
{
	public sealed class FindVarsWithLongValueLists : BaseSearchSettings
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
				if (!String.IsNullOrEmpty(loVariable.DefaultValueList.Trim()))
				{
					if (!loVariable.ValueListAsDropdown)
					{
						// Entries are counted by splitting on ';'. "a;b;c" gives 3 and is not
						// reported, "a;b;c;d" gives 4 and is, and a trailing ';' adds an empty
						// entry to the count.
						if (loVariable.DefaultValueList.Split(';').Count() > 3)
						{
							if (!loVariable.LimitToValueList)
							{
								rsFindText = loVariable.DefaultValueList;
								lbResult = true;
							}
						}
					}
				}
			}

			return lbResult;
		}

	}
}
