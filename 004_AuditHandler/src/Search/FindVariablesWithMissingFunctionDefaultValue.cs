/*
 * Search filter that reports required variables that can be switched off during entry although a
 * function uses them. A variable counts as switchable when its first dialog-tree reference lies
 * under an IfNode, or when no dialog tree references it. It is then reported if a parameter tree
 * not held by an IfItem references it.
 */
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.DatastoreItems.Contents;
using AuditData.Serializer;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Contents;
using System;

namespace AuditHandler.Search
{
	public sealed class FindVariablesWithMissingFunctionDefaultValue : BaseSearchSettings
	{
		public override string GetSearchShortDescription() { return "Variablen die einen Standardwert für Funktionen brauchen"; }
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
			rsFindText = "";
			lbResult = false;
			if (poItemToCheck is BaseClassVariableItem)
			{
				BaseClassVariableItem loVariable = (BaseClassVariableItem)poItemToCheck;
				if (!loVariable.IsOptional())
				{
					BaseClassVariableNode loDialogNode = null;
					foreach (BaseNode loNode in loVariable.NodesRefHandler.References.Values)
					{
						if (loNode.RootNode is DialogTreeRootNode)
						{
							// Only the first reference from a dialog tree is kept, cast to
							// BaseClassVariableNode.
							loDialogNode = (BaseClassVariableNode)loNode;
							break;
						}
					}

					bool lbSwitchable = false;
					if (loDialogNode != null)
					{
						if (loDialogNode.GetParentByType<IfNode>() != null)
							lbSwitchable = true;
					}
					else
					{
						// A variable without any dialog-tree reference is treated as switchable as
						// well.
						lbSwitchable = true;
					}

					if (lbSwitchable)
					{
						foreach (BaseNode loNode in loVariable.NodesRefHandler.References.Values)
						{
							if ((loNode.RootNode is ParameterTreeRootNode) && !(((ParameterTreeRootNode)loNode.RootNode).Tree.TreeHolder is IfItem))
							{
								// The message is prefixed with a newline, and the loop stops at
								// the first function reference, so the message is added at most
								// once.
								rsFindText += "\nDieser Wert kann in der Erfassung abgeschaltet werden, obwohl er in einer Funktion verwendet wird.";
								break;
							}
						}
					}

				}
			}

			if (!String.IsNullOrEmpty(rsFindText))
			{
				// Trimming strips the leading newline added above.
				rsFindText= rsFindText.Trim(Convert.ToChar("\n")).Trim(Convert.ToChar("\r")).Trim(Convert.ToChar("\n"));
				lbResult = true;
			}

			return lbResult;
		}

	}
}
