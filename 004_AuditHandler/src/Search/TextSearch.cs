/*
 * Tests one item against SearchText by walking a fixed sequence of places: name, text and variable
 * strings, description, note, function text or result, generated document text, external
 * references, and finally the item key. Most places are switched on or off by the flags. Substring
 * checks ignore case and use ordinal comparison. The first place that contains the text wins:
 * Match returns true and writes the whole matched string into rsFindText, so the caller sees the
 * full text where the hit was found.
 */
using System;
using AuditData;
using AuditData.Serializer;

using AuditData.DatastoreItems;
using AuditData.DatastoreItems.ClassElements;
using AuditData.DatastoreItems.Branches;

using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;

namespace AuditHandler.Search
{
    public sealed class TextSearch : BaseSearchSettings
    {
        public string SearchText = "";              //Search Text, = "" means not available.

        public bool SearchInTextProperties = true;
        public bool SearchInValues = true;
        public bool SearchInDescriptionProperties = true;
        public bool SearchInComments = true;
        public bool SearchInFunctions = true;
        public bool SearchInGeneratedDocumentParts = true;
        /// <summary>
        /// Unlike most of the flags above, name and key matching start switched off.
        /// </summary>
        public bool SearchInNameProperties;
        public bool SearchInItemKeys;   
        public bool ReqularExpression;  	//RegExp



        /// <summary>
        /// When nothing matches, rsFindText is not assigned. psTempPath is only passed on to the
        /// list, paragraph and cell text builders.
        /// </summary>
        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            bool bignoreCase = false;

            bignoreCase = false;

            string FindTextToCheck = SearchText;

            // IndexOf returns -1 when the text is absent, so adding 1 and comparing with 0 is true
            // for a hit at any position, including position 0.
            if (SearchInNameProperties && poItemToCheck.Name.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
            {
                rsFindText = poItemToCheck.Name;
                return true;
            } 

            // When Text contains the hit, the variable-specific strings below are never examined
            // and Text is reported instead.
            if (SearchInTextProperties)
            {
                if (poItemToCheck.Text.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
                {
                    rsFindText = poItemToCheck.Text;
                    return true;
                } 
                else if (poItemToCheck is BaseClassVariableItem)
                {
                    // The extra variable strings are null-guarded one by one and tried in this
                    // order, so the first non-null field that contains the text is the one
                    // reported.
                    BaseClassVariableItem myVariableItem = (BaseClassVariableItem)poItemToCheck;
                    if (myVariableItem.DefaultValue != null && myVariableItem.DefaultValue.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
                    {
                        rsFindText = myVariableItem.DefaultValue;
                        return true;
                    }
                    if (myVariableItem.ValueModifyWinLogin != null && myVariableItem.ValueModifyWinLogin.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
                    {
                        rsFindText = myVariableItem.ValueModifyWinLogin;
                        return true;
                    }
                    if (myVariableItem.AdaptionFlagsModifyWinLogin != null && myVariableItem.AdaptionFlagsModifyWinLogin.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
                    {
                        rsFindText = myVariableItem.AdaptionFlagsModifyWinLogin;
                        return true;
                    }
                    if (myVariableItem.CommentModifyWinLogin != null && myVariableItem.CommentModifyWinLogin.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
                    {
                        rsFindText = myVariableItem.CommentModifyWinLogin;
                        return true;
                    }
                    if (myVariableItem.ExternalReferencesModifyWinLogin != null && myVariableItem.ExternalReferencesModifyWinLogin.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
                    {
                        rsFindText = myVariableItem.ExternalReferencesModifyWinLogin;
                        return true;
                    }
                    if (myVariableItem.NoteModifyWinLogin != null && myVariableItem.NoteModifyWinLogin.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
                    {
                        rsFindText = myVariableItem.NoteModifyWinLogin;
                        return true;
                    }
                    if (myVariableItem.NullButtonCaption != null && myVariableItem.NullButtonCaption.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
                    {
                        rsFindText = myVariableItem.NullButtonCaption;
                        return true;
                    }
                    if (myVariableItem.NullDisplayText != null && myVariableItem.NullDisplayText.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
                    {
                        rsFindText = myVariableItem.NullDisplayText;
                        return true;
                    }
                }  
            }

            // Description is checked only after name and text, so an item whose name also contains
            // the text reports its name.
            if (SearchInDescriptionProperties && poItemToCheck.Description.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
            {
                rsFindText = poItemToCheck.Description;
                return true;
            }

            // HasNote is evaluated before Note.Text is read, and the && short-circuit skips that
            // read for items without a note.
            if (SearchInComments && poItemToCheck.HasNote() && poItemToCheck.Note.Text.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
            {
                rsFindText = poItemToCheck.Note.Text;
                return true;
            }

            // The function source is searched first. The evaluated result is searched only when
            // the source has no hit and the function is callable in the latest assembly.
            if (poItemToCheck is BaseClassFunctionItem && SearchInFunctions)
            {
                BaseClassFunctionItem myFunctionItem = (BaseClassFunctionItem)poItemToCheck;   //Cast... 

                if (myFunctionItem.FunctionText.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
                {
                    rsFindText = myFunctionItem.FunctionText;
                    return true;
                }
                else if (myFunctionItem.IsCallableInLatestAssembly)      //Check for result string if call is available..
                {
                    // Evaluates the function's display value with a null argument and searches
                    // that rendered string.
                    string SearchString = myFunctionItem.ValueDisplayString(null);
                    if (SearchString.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
                    {
                        rsFindText = SearchString;
                        return true;
                    }
                }
            }


            if (poItemToCheck is AdaptionParagraphItem && SearchInGeneratedDocumentParts)                    //we also want to search in label string..
            {
                // Uses only the first node reference. ElementAtOrDefault yields null when there is
                // none, which the check below handles. The cast requires the referenced node to be
                // an AdaptionParagraphNode.
                AdaptionParagraphNode myAdaptionParagraphNode = (AdaptionParagraphNode)System.Linq.Enumerable.ElementAtOrDefault(poItemToCheck.NodesRefHandler.References.Values, 0);   //Get first node, every item has at least one node....

                if (myAdaptionParagraphNode != null)
                {
                    string SearchString = myAdaptionParagraphNode.GetAdaptionDisplayText();
                    if (SearchString.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
                    {
                        rsFindText = SearchString;
                        return true;
                    }
                }
            }

            // Only assigned variables have their displayed value searched. Unassigned ones are
            // skipped even when SearchInValues is set.
            if (poItemToCheck is BaseClassVariableItem && SearchInValues) //we also want to search in values
            {
                BaseClassVariableItem myVariableItem = (BaseClassVariableItem)poItemToCheck;
                if (myVariableItem.IsAssigned)
                {
                    string SearchString = myVariableItem.ValueDisplayString(null);

                    if (SearchString.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
                    {
                        rsFindText = SearchString;
                        return true;
                    }
                }
            }

            if (poItemToCheck is ListItem && SearchInGeneratedDocumentParts)                    //we also want to search in label string..
            {
                // As with adaption paragraphs, only the first referenced node is used, and it is
                // cast to ListNode.
                ListNode myListNode = (ListNode)System.Linq.Enumerable.ElementAtOrDefault(poItemToCheck.NodesRefHandler.References.Values, 0);   //Get first node, every item has at least one node....

                if (myListNode != null)
                {
                    // Builds the full list text, passing the temp path and fixed empty and false
                    // arguments, then searches it.
                    string SearchString = myListNode.GetFullListNodeText(psTempPath, "", "", false, false);

                    if (SearchString.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
                    {
                        rsFindText = SearchString;
                        return true;
                    }
                }
            }

            if (poItemToCheck is ParagraphItem && SearchInGeneratedDocumentParts)                    //we also want to search in paragraph runs and images...
            {
                // Takes the first referenced node and casts it to ParagraphNode, so the full
                // generated paragraph text is searched rather than the item's own fields.
                ParagraphNode myParagraphNode = (ParagraphNode)System.Linq.Enumerable.ElementAtOrDefault(poItemToCheck.NodesRefHandler.References.Values, 0);   //Get first node, every item has at least one node....

                if (myParagraphNode != null)
                {
                    string SearchString = myParagraphNode.GetFullParagraphText(psTempPath, "", "", false, false);

                    if (SearchString.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
                    {
                        rsFindText = SearchString;
                        return true;
                    }
                }
            }

            if (poItemToCheck is TableCellItem && SearchInGeneratedDocumentParts)                    //we also want to search in table cells and images...
            {
                // Takes the first referenced node and casts it to TableCellNode to build the full
                // cell text.
                TableCellNode myTableCellNode = (TableCellNode)System.Linq.Enumerable.ElementAtOrDefault(poItemToCheck.NodesRefHandler.References.Values, 0);   //Get first node, every item has at least one node....

                if (myTableCellNode != null)
                { 
                    string SearchString = myTableCellNode.GetFullCellText(psTempPath, "","", false);   

                    if (SearchString.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
                    {
                        rsFindText = SearchString;
                        return true;
                    }
                }
            }


            // External references are searched whatever the flags say. For each link, its name is
            // checked before its reference string, and links are tried in collection order.
            if (poItemToCheck.HasExternalReferences())
            {
                foreach (UserReference MyLink in poItemToCheck.ExternalReferences.References)
                {
                    if (MyLink.Name.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
                    {
                        rsFindText = MyLink.Name;
                        return true;
                    }
                    if (MyLink.ReferenceString.IndexOf(FindTextToCheck, StringComparison.OrdinalIgnoreCase) + 1 != 0)
                    {
                        rsFindText = MyLink.ReferenceString;
                        return true;
                    }
                }
            }

            // Key matching is exact equality, not substring. Both sides lose one leading brace and
            // one trailing brace and are lower-cased, so a search text written as an upper-case
            // key in braces still matches the key's plain form.
            if (SearchInItemKeys)
            {
                string buildKeyFinding = (poItemToCheck.Key.ToString().TrimStart('{').TrimEnd('}').ToLower() ?? "");
                string buildSearchFinding = (FindTextToCheck.TrimStart('{').TrimEnd('}').ToLower() ?? "");

                if (buildKeyFinding == buildSearchFinding)
                {
                    rsFindText = poItemToCheck.Key.ToString();
                    return true;
                }
            }

            // bignoreCase is never changed from false, so reaching this line reports no match.
            return bignoreCase;    //Finally nothing matched....
        }

        /// <summary>
        /// The short description is just the raw search text.
        /// </summary>
        public override string GetSearchShortDescription()
        {
            return SearchText;
        }

        /// <summary>
        /// The tooltip is the search text followed by the time stamp built in the base class.
        /// </summary>
        public override string GetTooltipInfo()
        {
            return SearchText + GetTootipTimeExtension();
        }

        public override string GetSearchImageName()
        {
            // Returns the fixed image name "text".
            return "text";
        }

    }
}
