/*
 * Search filter that reports dialogs with an active If chain whose first variable is optional and
 * still unassigned, using a fixed message as the find text.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.DatastoreItems.Contents;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using System.Collections.Generic;

namespace AuditHandler.Search
{
	public sealed class FindAllOptionalAssignmentDialogs : BaseSearchSettings
	{


		public override string GetSearchShortDescription() { return "Optionale Fragen"; }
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
			ScreenItem loScreenItem = poItemToCheck as ScreenItem;
			if (loScreenItem != null)
			{
				// Only dialogs whose declaration node passes the If chain check reach the variable
				// test.
				if (loScreenItem.DeclarationNode.IsIfChainActiveForNode())
				{
					// Only the first variable node decides; a dialog with none yields false.
					List<BaseClassVariableNode> loChilds = loScreenItem.DeclarationNode.GetChildNodesByType<BaseClassVariableNode>();
					if (loChilds != null)
					{
						if (loChilds.Count > 0)
						{
							BaseClassVariableItem loVar = loChilds[0].Item;
							// An optional variable that has been answered is not reported.
							if (loVar.IsOptional() == true && loVar.IsAssigned == false)
							{
								rsFindText = "Diese Frage wurde optional nicht beantwortet";
								return true;
							}
						}
					}
				}
			}

			return false;
		}

	}
}
