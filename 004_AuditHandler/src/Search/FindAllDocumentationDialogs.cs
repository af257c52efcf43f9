/*
 * Search filter that reports dialogs (ScreenItem) whose first variable node has no path to the
 * document tree. Such a path is either a direct reference or one reached through parameter trees
 * via CascadeMatch. A dialog without variable nodes is never reported, and no chapter link is
 * consulted.
 */
using System.Collections.Generic;
using AuditData.Serializer;
using AuditData.DatastoreItems;
using AuditData.TreeNodes;
using AuditData.DatastoreItems.ClassElements;
using AuditData.TreeNodes.ClassElements;
using AuditData.DatastoreItems.Contents;
using AuditData.TreeNodes.Branches;
using AuditData.DatastoreItems.Branches;
using AuditData.TreeNodes.Contents;
using AuditData;
using System.Windows.Forms;

namespace AuditHandler.Search
{
	public sealed class FindAllDocumentationDialogs : BaseSearchSettings
	{
		/// <summary>
		/// Same recursion as in the other dialog filter. Document-tree references and declarations
		/// under an IfNode return true, parameter-tree references recurse into the tree's holding
		/// item, and an item with no references gives false.
		/// </summary>
		public bool CascadeMatch(BaseItem poItemToCheck)
		{
			foreach (BaseNode loNode in poItemToCheck.NodesRefHandler.References.Values)
			{
				if (loNode.RootNode is DocumentTreeRootNode)
					return true;

				if (poItemToCheck.DeclarationNode is IfNode)
					return true;

				if (loNode.RootNode is ParameterTreeRootNode)
				{
					ParameterTreeRootNode loParam = (ParameterTreeRootNode)loNode.RootNode;
					if (CascadeMatch(loParam.Tree.TreeHolder))
						return true;
				}
			}

			return false;
		}
		public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
		{
			ScreenItem loScreenItem = poItemToCheck as ScreenItem;
			if (loScreenItem != null)
			{
				List<BaseClassVariableNode> loList = loScreenItem.DeclarationNode.GetChildNodesByType<BaseClassVariableNode>();
				if (loList != null)
				{
					if (loList.Count > 0)
					{
						BaseClassVariableItem loItem = loList[0].Item;
						// lbFound stays false when the variable has no references at all, so such
						// a dialog is reported.
						bool lbFound = false;
						foreach (BaseNode loNode in loItem.NodesRefHandler.References.Values)
						{
							if (loNode.RootNode is DocumentTreeRootNode)
							{
								lbFound = true;
								break;
							}
							if (loNode.RootNode is ParameterTreeRootNode)
							{
								ParameterTreeRootNode loParam = (ParameterTreeRootNode)loNode.RootNode;
								// A false result here only lets the loop go on to the next
								// reference.
								lbFound = CascadeMatch(loParam.Tree.TreeHolder);
								if (lbFound == true)
									break;
							}
						}

						if (lbFound == false)
						{
							rsFindText = "Fragen ohne Dokumentbezug";
							return true;
						}
					}
				}
			}
			return false;
		}

		public override string GetSearchShortDescription() { return "Dokumentationsfragenn"; }
		/// <summary>
		/// Der Hilfetext zur Suche
		/// </summary>
		/// <returns></returns>
		public override string GetTooltipInfo()
		{
			return GetSearchShortDescription() + this.GetTootipTimeExtension();
		}
		public override string GetSearchImageName() { return "no-document_dot"; }
		
	}
}
