/*
 * Search filter that reports every class variable for which IsOptional returns true, with a fixed
 * message as the find text.
 */
using AuditData.Serializer;
using AuditData.DatastoreItems;
using AuditData.TreeNodes;
using AuditData.DatastoreItems.ClassElements;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Branches;
using AuditData.DatastoreItems.Branches;

namespace AuditHandler.Search
{
	public sealed class FindVariablesWithOptionalFlag : BaseSearchSettings
	{
		public override string GetSearchShortDescription() { return "Variablen die Optional konfiguriert sind"; }
		/// <summary>
		/// Der Hilfetext zur Suche
		/// </summary>
		/// <returns></returns>
		public override string GetTooltipInfo()
		{
			return GetSearchShortDescription() + this.GetTootipTimeExtension();
			
		}
		public override string GetSearchImageName() { return "var_optional"; }

		public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
		{
			// The find text is cleared before the type test, so non-variables and required
			// variables return an empty text.
			rsFindText = "";
			
			// Items of any other type become null here and fall through to false.
			BaseClassVariableItem loVariable = poItemToCheck as BaseClassVariableItem;
			if (loVariable != null)
			{
				if (loVariable.IsOptional())
				{
					rsFindText = "Diese Variable ist optional";
					return true;
				}
			}

			return false;
		}

	}
}
