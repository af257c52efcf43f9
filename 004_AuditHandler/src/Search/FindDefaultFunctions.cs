/*
 * A search that flags function items whose function text still equals one of a fixed set of
 * initial templates. Match accepts only BaseClassFunctionItem instances. It compares the text
 * against four exact strings and four regular expressions built on "result = P_<digits>.Value",
 * either bare or compared with an empty string, 0 or Nothing. A hit sets a fixed find text. The
 * remaining overrides supply the description, tooltip and image name.
 */
using System.Text.RegularExpressions;
using System.Windows.Forms;
using lanneTec;
using dorlaVik;
using AuditData;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.ClassElements;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.Adaptions;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;

namespace AuditHandler.Search
{
    public sealed class FindDefaultFunctions : BaseSearchSettings
    {

        public override string GetSearchShortDescription()
        {
            return "Funktionen mit Standard-Funktionstext";
        }

        /// <summary>
        /// Joins the short description with the time extension that the base class provides.
        /// </summary>
        public override string GetTooltipInfo()
        {
            return (GetSearchShortDescription() + GetTootipTimeExtension());
        }

        /// <summary>
        /// Returns false with an empty find text for any item that is not a function item, or whose
        /// text matches no pattern. rsFindText is cleared first, so a value from an earlier call
        /// never survives a miss.
        /// </summary>
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            bool lbSuccess = false;

            lbSuccess = false;
            rsFindText = "";

            if (poItemToCheck is BaseClassFunctionItem)
            {
                BaseClassFunctionItem loFunctionItem = (BaseClassFunctionItem)poItemToCheck;

                // These exact comparisons are case- and whitespace-sensitive, so "result = true"
                // or a trailing space is not treated as a default.
                if (loFunctionItem.FunctionText == "result = \"TEXT\"")
                {
                    lbSuccess = true;
                }
                else if (loFunctionItem.FunctionText == "result = 0")
                {
                    lbSuccess = true;
                }
                else if (loFunctionItem.FunctionText == "result = True")
                {
                    lbSuccess = true;
                }
                else if (loFunctionItem.FunctionText == "result = Now()")
                {
                    lbSuccess = true;
                }
                else if (Regex.IsMatch(loFunctionItem.FunctionText, @"^result = P_\d{1,}\.Value$"))
                {
                    lbSuccess = true;
                }
                else if (Regex.IsMatch(loFunctionItem.FunctionText, @"^result = P_\d{1,}\.Value <> """"$"))
                {
                    lbSuccess = true;
                }
                else if (Regex.IsMatch(loFunctionItem.FunctionText, @"^result = P_\d{1,}\.Value <> 0$"))
                {
                    lbSuccess = true;
                }
                else if (Regex.IsMatch(loFunctionItem.FunctionText, @"^result = P_\d{1,}\.Value <> Nothing$"))
                {
                    lbSuccess = true;
                }

                if (lbSuccess)
                {
                    rsFindText = "Funktion im Initialzustand";
                }
            }

            return lbSuccess;
        }

        public override string GetSearchImageName()
        {
            return "function";
        }
    }
}
