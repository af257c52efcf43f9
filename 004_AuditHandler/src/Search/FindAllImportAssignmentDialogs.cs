/*
 * Search filter that reports dialogs whose first variable got its value by import, and shows the
 * variable's import information as the find text. Only dialogs whose declaration node passes
 * IsIfChainActiveForNode are considered.
 */
using AuditData.DatastoreItems;
using System.Collections.Generic;
using AuditData.Serializer;
using AuditData.DatastoreItems.Contents;
using AuditData.TreeNodes;
using AuditData.DatastoreItems.ClassElements;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using AuditData.DatastoreItems.Branches;

namespace AuditHandler.Search
{
	public sealed class FindAllImportAssignmentDialogs : BaseSearchSettings
	{


		public override string GetSearchShortDescription() { return "Importierte Fragen"; }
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
			ScreenItem loScreenItem = poItemToCheck as ScreenItem;
			if (loScreenItem != null)
			{
				// Dialogs that fail the If chain check are skipped before any variable is looked
				// at.
				if (loScreenItem.DeclarationNode.IsIfChainActiveForNode())
				{
					List<BaseClassVariableNode> loChilds = loScreenItem.DeclarationNode.GetChildNodesByType<BaseClassVariableNode>();
					if (loChilds != null)
					{
						if (loChilds.Count > 0)
						{
							BaseClassVariableItem loVar = loChilds[0].Item;
							// Both flags must hold; an import flag on an unassigned variable does
							// not count.
							if (loVar.IsAssigned == true && loVar.IsImportAssigned == true)
							{
								rsFindText = loVar.ImportInfo;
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
