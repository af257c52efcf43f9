/*
 * Search filter that reports class variables whose value has been assigned, and describes each hit
 * by who changed the value and when.
 */
using AuditData.DatastoreItems;
using AuditData.Serializer;
using AuditData.DatastoreItems.Contents;
using AuditData.TreeNodes;
using AuditData.DatastoreItems.ClassElements;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using AuditData.DatastoreItems.Branches;

namespace AuditHandler.Search
{
	public sealed class FindAllAssignedVars : BaseSearchSettings
	{
		public override string GetSearchShortDescription() { return "Erfasste Werte"; }
		/// <summary>
		/// Der Hilfetext zur Suche
		/// </summary>
		/// <returns></returns>
		public override string GetTooltipInfo()
		{
			return GetSearchShortDescription() + this.GetTootipTimeExtension();
		}

		public override string GetSearchImageName() { return "ok"; }

		public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
		{
			// Any item that is not a BaseClassVariableItem becomes null here and falls through to
			// false.
			BaseClassVariableItem loVariable = poItemToCheck as BaseClassVariableItem;
			if (loVariable != null)
			{
				if (loVariable.IsAssigned == true)
				{
					// The text reads "Geändert von <login> am <date>", with the date written by
					// its own ToString.
					rsFindText = "Geändert von " + loVariable.ValueModifyWinLogin + " am " + loVariable.ValueModifyDateTime.ToString();
					return true;
				}
			}

			return false;
		}

	}
}
