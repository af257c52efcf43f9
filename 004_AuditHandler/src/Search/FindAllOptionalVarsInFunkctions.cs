/*
 * Search filter that reports nullable class variables referenced from at least one parameter tree
 * whose holder is not an IfItem. The first such reference ends the search with a fixed message.
 */
using AuditData.Serializer;
using AuditData.DatastoreItems;
using AuditData.TreeNodes;
using AuditData.TreeNodes.ClassElements;
using AuditData.DatastoreItems.ClassElements;
using AuditData.TreeNodes.Branches;
using AuditData.DatastoreItems.Branches;

namespace AuditHandler.Search
{
	public sealed class FindAllOptionalVarsInFunkctions : BaseSearchSettings
	{


		public override string GetSearchShortDescription() { return "NULL-fähige Variablen in Funktion verwendet"; }
		/// <summary>
		/// Der Hilfetext zur Suche
		/// </summary>
		/// <returns></returns>
		public override string GetTooltipInfo()
		{
			return GetSearchShortDescription() + this.GetTootipTimeExtension();
		}

		public override string GetSearchImageName() { return "function"; }

		public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
		{
			BaseClassVariableItem loVariable = poItemToCheck as BaseClassVariableItem;
			if (loVariable != null)
			{
				if (loVariable.IsNullable == true)
				{
					// References from other trees are skipped, because their root is not a
					// ParameterTreeRootNode and the cast below gives null.
					foreach (BaseNode loNode in loVariable.NodesRefHandler.References.Values)
					{
						ParameterTreeRootNode loRoot = loNode.RootNode as ParameterTreeRootNode;
						if (loRoot != null)
						{
							// A parameter tree held by an IfItem does not count; only other
							// holders trigger a hit.
							if (!(loRoot.Tree.TreeHolder is IfItem))
							{
								rsFindText = "NULL-Variable wird in Funktionen verwendet";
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
