/*
 * Search filter that reports text variables that allow line breaks. It adds a warning line when
 * multi-line display is not turned on for the same variable.
 */
using AuditData.Serializer;
using AuditData.DatastoreItems;
using AuditData.TreeNodes;
using AuditData.DatastoreItems.ClassElements;
using AuditData.TreeNodes.ClassElements;
using AuditData.DatastoreItems.Contents;
using AuditData.TreeNodes.Branches;
using AuditData.DatastoreItems.Branches;
using AuditData;

namespace AuditHandler.Search
{
	public sealed class FindLinebreakableVariables : BaseSearchSettings
	{


		public override string GetSearchShortDescription() { return "Erlaubte Zeilenumbrüche in Variablen"; }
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
			// Only StringVariableItem is checked; other variable kinds never match.
			if (poItemToCheck is StringVariableItem)
			{
				StringVariableItem loVariable = (StringVariableItem)poItemToCheck;
				if (loVariable.AllowLinebreak)
				{
					rsFindText = "Mehrzeilige Eingabe erlaubt";
					// The warning is appended after a newline. A hit without TextMultiLine
					// therefore shows two lines, while a hit with it shows only the first.
					if (!loVariable.TextMultiLine)
						rsFindText += "\nAchtung! Es ist keine mehrzeilige Darstellung aktiviert.";

					return true;
				}
			}	
			return false;
		}

	}
}
