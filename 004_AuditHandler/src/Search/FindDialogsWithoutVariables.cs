/*
 * Search filter that reports dialogs whose declaration holds anything other than exactly one
 * variable node, that is none or more than one. Each case gets its own message, and dialogs with
 * exactly one variable pass.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using AuditData.Serializer;
using AuditData.DatastoreItems;
using AuditData.TreeNodes;
using AuditData.DatastoreItems.ClassElements;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Contents;
using AuditData.TreeNodes.Branches;
using AuditData.DatastoreItems.Branches;
using AuditData;

namespace AuditHandler.Search
{
	public sealed class FindDialogsWithoutVariables : BaseSearchSettings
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
		public override string GetSearchImageName() { return "screen"; }

		public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
		{
			bool lbResult = false;
			// The find text is cleared up front, so items that do not match return with an empty
			// text.
			rsFindText = "";
			lbResult = false;
			if (poItemToCheck is ScreenItem)
			{
				List<BaseClassVariableNode> loList = ((ScreenItem)poItemToCheck).DeclarationNode.GetChildNodesByType<BaseClassVariableNode>();
				// A null list and an empty list are both treated as a dialog with no variable.
				if (loList == null)
				{
					rsFindText = "Dialog enthält keine Variable.";
					lbResult = true;
				}
				else if (loList.Count < 1)
				{
					rsFindText = "Dialog enthält keine Variable.";
					lbResult = true;
				}
				else if (loList.Count > 1)
				{
					rsFindText = "Dialog enthält mehr als eine Variable.";
					lbResult = true;
				}
			}

			return lbResult;
		}

	}
}
