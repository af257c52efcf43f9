/*
 * Search filter that reports dialogs whose first variable is assigned with an answer flagged as a
 * repetition answer. No If chain check is made, so dialogs are reported whatever their If state.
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
using AuditData;

namespace AuditHandler.Search
{
	public sealed class FindAllRepetitionDialogs : BaseSearchSettings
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

		public override string GetSearchImageName() { return "screen"; }



		public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
		{
			ScreenItem loScreenItem = poItemToCheck as ScreenItem;
			if (loScreenItem != null)
			{
				List<BaseClassVariableNode> loChilds = loScreenItem.DeclarationNode.GetChildNodesByType<BaseClassVariableNode>();
				if (loChilds != null)
				{
					if (loChilds.Count > 0)
					{
						BaseClassVariableItem loVar = loChilds[0].Item;
						// Assignment is read only after IsAssigned is true, because &&
						// short-circuits.
						if (loVar.IsAssigned == true && loVar.Assignment.RepetitionAnswer == true)
						{
							// The find text is whatever GetTootipTimeExtension returns, the same
							// suffix the tooltip appends, not a message of its own.
							rsFindText = this.GetTootipTimeExtension();
							return true;
						}
					}
				}

			}

			return false;
		}
	}
}
