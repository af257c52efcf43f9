/*
 * Finds class functions and variables whose displayed value, evaluated at a node that references
 * them, contains the word "Laufzeitfehler"; functions that are not callable in the latest assembly
 * are also reported. Match walks the item's reference nodes, asks the item for its display string
 * at each node, and returns the first hit's text as the find text.
 */
using System;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.ClassElements;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;

namespace AuditHandler.Search
{
    public sealed class FindRuntimeErrors : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            if (poItemToCheck is BaseClassFunctionItem)
            {
                // A function with no reference nodes never enters this loop, so this branch cannot
                // report it, whether or not it is compiled.
                foreach (BaseNode node in poItemToCheck.NodesRefHandler.References.Values)
                {
                    BaseClassFunctionItem funcItem = (BaseClassFunctionItem)poItemToCheck;
                    if (funcItem.IsCallableInLatestAssembly)
                    {
                        string txt = funcItem.ValueDisplayString(node);
                        // IndexOf returns -1 when the word is absent, so "+ 1 == 0" means not
                        // found and the next node is tried; the comparison ignores case.
                        if (txt.IndexOf("Laufzeitfehler", StringComparison.OrdinalIgnoreCase) + 1 == 0) continue;
                        rsFindText = txt;
                        return true;
                    }
                    else
                    {
                        // Callability belongs to the item, not the node, so a function that is not
                        // callable is reported at its first reference without evaluating any
                        // value.
                        rsFindText = "Nicht kompiliert";
                        return true;
                    }
                }
            }
            if (poItemToCheck is BaseClassVariableItem)
            {
                foreach (BaseNode node in poItemToCheck.NodesRefHandler.References.Values)
                {
                    BaseClassVariableItem varItem = (BaseClassVariableItem)poItemToCheck;
                    // Unassigned variables are skipped at every node, so they can never match
                    // here.
                    if (varItem.IsAssigned)
                    {
                        string txt = varItem.ValueDisplayString(node);
                        // The same -1 test, inverted: any position of the word counts as a hit.
                        if (txt.IndexOf("Laufzeitfehler", StringComparison.OrdinalIgnoreCase) + 1 != 0)
                        {
                            rsFindText = txt;
                            return true;
                        }
                    }
                }
            }
            return false;
        }

        public override string GetSearchShortDescription()
        {
            return "Laufzeitfehler";
        }

        public override string GetTooltipInfo()
        {
            return this.GetSearchShortDescription() + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            return "error";
        }
    }
}
