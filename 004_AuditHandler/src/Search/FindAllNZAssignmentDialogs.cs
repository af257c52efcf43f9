/*
 * Search filter that reports dialogs with an active If chain whose first variable is assigned,
 * nullable and holds a null assignment. Each hit is marked with a fixed message.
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
	public sealed class FindAllNZAssignmentDialogs : BaseSearchSettings
	{


		public override string GetSearchShortDescription() { return "NZ beantwortete Fragen"; }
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
				// The If chain check on the declaration node comes first; dialogs that fail it are
				// never inspected further.
				if (loScreenItem.DeclarationNode.IsIfChainActiveForNode())
				{
					List<BaseClassVariableNode> loChilds = loScreenItem.DeclarationNode.GetChildNodesByType<BaseClassVariableNode>();
					if (loChilds != null)
					{
						if (loChilds.Count > 0)
						{
							BaseClassVariableItem loVar = loChilds[0].Item;
							// The checks run left to right and short-circuit, so Assignment is
							// only read once the variable is known to be assigned and nullable.
							if (loVar.IsAssigned == true && loVar.IsNullable == true && loVar.Assignment.IsNull == true)
							{
								rsFindText = "Frage wurde mit NZ beantwortet";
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
