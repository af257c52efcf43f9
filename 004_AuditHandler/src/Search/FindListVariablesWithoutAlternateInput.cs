/*
 * Search filter that reports text variables that have a non-blank default value list and
 * LimitToValueList set, using a fixed message.
 */
using System;
using AuditData.Serializer;
using AuditData.DatastoreItems;
using AuditData.TreeNodes;
using AuditData.DatastoreItems.ClassElements;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Contents;
using AuditData.TreeNodes.Branches;
using AuditData.DatastoreItems.Branches;
using System.Windows.Forms;

namespace AuditHandler.Search
{
	public sealed class FindListVariablesWithoutAlternateInput : BaseSearchSettings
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
			// The find text is cleared first, so every item that does not match leaves with an
			// empty text.
			rsFindText = "";
			lbResult = false;
			if (poItemToCheck is StringVariableItem)
			{
				StringVariableItem loVariable = (StringVariableItem)poItemToCheck;
				// The null test comes before Trim, since calling Trim on a null string throws.
				if (loVariable.DefaultValueList != null)
				{
					// A list made only of whitespace trims to empty and does not count as a list.
					if (!String.IsNullOrEmpty(loVariable.DefaultValueList.Trim()))
					{
						if (loVariable.LimitToValueList)
						{
							rsFindText = "Auswahlliste ohne alternative Eingabemöglichkeit";
							lbResult = true;
						}
					}
				}
			}

			return lbResult;
		}

	}
}
