/*
 * Flags variables whose usage looks unusual and lists every finding as its own line in the find
 * text. A variable with fewer than two reference nodes gets a single "unused" message. Otherwise
 * its references are counted by whether their parent is a screen node or their root is the
 * document tree, and messages are added from those counts.
 */
using System;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;

namespace AuditHandler.Search
{
    public sealed class FindStrangeUsedVariables : BaseSearchSettings
    {
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            bool returnValue = false;
            rsFindText = "";
            returnValue = false;
            if (poItemToCheck is BaseClassVariableItem && (poItemToCheck as BaseClassVariableItem).NodesRefCount < 2)
            {
                rsFindText = rsFindText + "\nVariable wird in der Vorlage nicht verwendet.";
            }
            else if (poItemToCheck is BaseClassVariableItem)
            {
                BaseClassVariableItem varItem = (BaseClassVariableItem)poItemToCheck;
                int screenNodeCount = 0;
                int templateNodeCount = 0;
                foreach (BaseNode node in varItem.NodesRefHandler.References.Values)
                {
                    // The two tests are independent, so one reference can raise both counters; a
                    // null ParentNode is simply not counted as a screen.
                    if (node.ParentNode != null && node.ParentNode is ScreenNode) screenNodeCount++;
                    if (node.RootNode is DocumentTreeRootNode) templateNodeCount++;
                }
                // Exactly one screen reference adds nothing; zero screens and two or more screens
                // each add one line.
                if (screenNodeCount == 0) rsFindText = rsFindText + "\nFür diese Variable gibt es keinen Erfassungsdialog.";
                if (screenNodeCount > 1) rsFindText = rsFindText + "\nFür diese Variable gibt es mehrere Erfassungsdialoge.";
                // The template check applies only to string variables not limited to a value list.
                // For example, one screen reference and no document references on such a variable
                // yields just this line.
                if (templateNodeCount < 1 && poItemToCheck is StringVariableItem && !((StringVariableItem)poItemToCheck).LimitToValueList) rsFindText = rsFindText + "\nTextvariable (ohne Limitierung auf Werteliste) wird nicht im Dokument verwendet.";
            }
            if (!string.IsNullOrEmpty(rsFindText))
            {
                // Every message starts with "\n", so the trims remove that leading newline; the
                // "\r" trim only changes text that begins or ends with a carriage return.
                rsFindText = rsFindText.Trim(Convert.ToChar("\n")).Trim(Convert.ToChar("\r")).Trim(Convert.ToChar("\n"));
                returnValue = true;
            }
            return returnValue;
        }

        public override string GetSearchShortDescription()
        {
            return "Ungewöhnliche Variablenverw.";
        }

        public override string GetTooltipInfo()
        {
            return this.GetSearchShortDescription() + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            return "variable";
        }
    }
}
