/*
 * Search filter that reports dialogs (ScreenItem) with no tie to the document, using a fixed
 * message. A dialog is tied when its chapter link key is set, or when its first variable node is
 * referenced from the document tree. That reference can be direct or reached through parameter
 * trees, which CascadeMatch follows from each tree to the item that holds it.
 */
using System;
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
	public sealed class FindAllDialogsWithoutDocumentReference : BaseSearchSettings
	{
		/// <summary>
		/// Recursive check over an item's references. A document-tree reference or a declaration
		/// under an IfNode returns true, and a parameter-tree reference recurses into the item
		/// holding that tree. An item with no references returns false even when it is declared
		/// under an IfNode.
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
				bool lbFound = false;
				Guid loID = loScreenItem.ChapterLinkKey;
				// A set chapter link settles the match, and the reference walk below is skipped.
				if (loID != Guid.Empty)
				{
					lbFound = true;
				}

				if (lbFound == false)
				{
					List<BaseClassVariableNode> loList = loScreenItem.DeclarationNode.GetChildNodesByType<BaseClassVariableNode>();
					if (loList != null)
					{
						if (loList.Count > 0)
						{
							// Only the first variable node is examined; a dialog with none stays
							// unmatched and is reported.
							BaseClassVariableItem loItem = loList[0].Item;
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
									lbFound = CascadeMatch(loParam.Tree.TreeHolder);
									if (lbFound == true)
										break;
								}
							}
						}
					}
				}

				if (lbFound == false)
				{
					rsFindText = "Frage hat keinen Bezug zum Dokument";
					return true;
				}
			}
			return false;
		}
		public override string GetSearchShortDescription() { return "Fragen ohne Dokumentbezug"; }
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
