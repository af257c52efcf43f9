/*
 * Search filter that reports dialogs with an active If chain whose first variable is not optional
 * and has no assigned value, using a fixed message.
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
	public sealed class FindAllUnassignmentDialogs : BaseSearchSettings
	{


		public override string GetSearchShortDescription() { return "Offene Fragen"; }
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
				// Dialogs that fail the If chain check on their declaration node are skipped
				// entirely.
				if (loScreenItem.DeclarationNode.IsIfChainActiveForNode())
				{
					List<BaseClassVariableNode> loChilds = loScreenItem.DeclarationNode.GetChildNodesByType<BaseClassVariableNode>();
					if (loChilds != null)
					{
						if (loChilds.Count > 0)
						{
							BaseClassVariableItem loVar = loChilds[0].Item;
							// Optional variables are excluded here. An unanswered question is
							// therefore reported by this filter or by the optional-question
							// filter, depending on IsOptional.
							if (loVar.IsOptional() == false && loVar.IsAssigned == false)
							{
								rsFindText = "Diese Frage wurde nicht beantwortet";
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
