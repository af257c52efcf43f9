/*
 * A search that reports segment items whose screen-level variables are referenced little or not at
 * all. Match gathers all variable nodes under the segment's declaration node and keeps those whose
 * direct parent is a ScreenNode. It reports the segment when no such variable exists, or when each
 * of them has at most two references. The remaining overrides give the description, tooltip and
 * image name shown for this search.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using lanneTec;
using dorlaVik;
using AuditData;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.ClassElements;
using AuditData.DatastoreItems.Branches;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;

namespace AuditHandler.Search
{
    public sealed class FindDialogBranchesWithoutCrossReferences : BaseSearchSettings
    {

        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            bool lbSuccess = false;

            rsFindText = "";
            lbSuccess = false;

            if (poItemToCheck is SegmentItem)
            {
                // The cast throws an InvalidCastException if the segment's DeclarationNode is not
                // a SegmentNode.
                List<BaseClassVariableNode> loGlobalNodes = ((SegmentNode)((SegmentItem)poItemToCheck).DeclarationNode).GetAllChildNodesByTypeRecursivly<BaseClassVariableNode>(false, false, false);
                List<BaseClassVariableNode> loFinalNodes = new List<BaseClassVariableNode>();
        
                if (loGlobalNodes != null)
                {
                    foreach (BaseClassVariableNode loGlobalNode in loGlobalNodes)
                    {
                        // Only variables whose direct parent is a screen are kept; variables
                        // nested deeper are ignored.
                        if (loGlobalNode.ParentNode is ScreenNode)
                        {
                            loFinalNodes.Add(loGlobalNode);
                        }
                    }
                }

                // A segment with no screen variables at all counts as unused.
                if (loFinalNodes.Count == 0)
                {
                    rsFindText = "Erfassungszweig wird nicht weiterverwendet";
                    lbSuccess = true;
                }
                else
                {
                    foreach(BaseClassVariableNode loFinalNode in loFinalNodes)
                    {
                        // A single variable with more than two references marks the branch as
                        // used, and the method returns false at once with an empty find text. For
                        // example, reference counts 1, 2, 2 give a match, while counts 1, 3 do
                        // not.
                        if (loFinalNode.Item.NodesRefHandler.References.Count > 2)
                        {
                            return false;
                        }
                    }
                    rsFindText = "Erfassungszweig wird nicht weiterverwendet";
                    lbSuccess = true;
                }
            }

            return lbSuccess;
        }

        public override string GetSearchShortDescription()
        {
            return "Erfassungszweig wird nicht weiterverwendet";
        }

        public override string GetTooltipInfo()
        {
            return (GetSearchShortDescription() + GetTootipTimeExtension());
        }

        public override string GetSearchImageName()
        {
            return "segment";
        }
    }
}
