/*
 * Filters variable class elements by assignment status, assignment kind, null or repetition
 * answers, and by text in the answer or in the question shown on the variable's screens. It also
 * builds a multi-line tooltip describing the chosen settings. Match applies the filters as a chain
 * of early returns, so an item must pass every active filter, and a setting left at All or None
 * skips its filter. The answer and question comparisons write the find text, with the question
 * text taking precedence when both comparisons are active.
 */
using System.Collections.Generic;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.ClassElements;
using AuditData.TreeNodes.Branches;

namespace AuditHandler.Search
{
    public sealed class QuestionSearch : BaseSearchSettings
    {
        public enum QuestionPermissionTypes
        {
            All,
            PermissionSet,
            PermissionNotSet,
            PermissionSetToMe
        }

        public enum QuestionSwitchTypes
        {
            All,
            SwitchActive,
            SwitchInactive
        }

        public enum QuestionStatusTypes
        {
            All,
            StatusAssigned,
            StatusNotAssigned
        }

        public enum AssignmentKindTypes
        {
            All,
            KindInput,
            KindImport,
            KindOptional
        }

        public enum TextCompareTypes
        {
            None,
            Equals,
            Contains
        }

        /// <summary>
        /// Fields default to the first enum member (All or None) and to false, so a fresh instance
        /// matches every variable item.
        /// </summary>
        public QuestionPermissionTypes QuestionPermissionType;
        public QuestionSwitchTypes QuestionSwitchType;
        public QuestionStatusTypes QuestionStatusType;
        public AssignmentKindTypes AssignmentKindType;
        public TextCompareTypes AssignmentTextCompareType;
        public TextCompareTypes QuestionTextCompareType;
        /// <summary>
        /// AContainsText is compared against the answer and QContainsText against the question;
        /// both sides are lower-cased, so the comparisons ignore case.
        /// </summary>
        public string AContainsText = "";
        public string QContainsText = "";
        public bool ANullAssignment;
        public bool AOwnAssignment;
        public bool ARepetitionAssignment;
        public bool QDocumentation;

        public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
        {
            if (poItemToCheck is BaseClassVariableItem varItem)
            {
                // Either the Assigned status or the null-answer option requires the variable to be
                // assigned or optional.
                if (this.QuestionStatusType == QuestionStatusTypes.StatusAssigned || this.ANullAssignment)
                {
                    if (!varItem.IsAssigned && !varItem.IsOptional()) return false;
                }

                if (this.QuestionStatusType == QuestionStatusTypes.StatusNotAssigned)
                {
                    // Open means neither assigned nor optional, so an optional variable is never
                    // reported as open.
                    if (varItem.IsAssigned || varItem.IsOptional()) return false;
                }

                if (AssignmentKindType == AssignmentKindTypes.KindInput && !varItem.IsAssigned) return false;
                if (AssignmentKindType == AssignmentKindTypes.KindImport && !varItem.IsImportAssigned) return false;
                // && binds tighter than ||, so KindOptional keeps only variables that are optional
                // and not assigned; for example, an optional variable that already has an answer
                // is dropped.
                if (AssignmentKindType == AssignmentKindTypes.KindOptional && !varItem.IsOptional() || AssignmentKindType == AssignmentKindTypes.KindOptional && varItem.IsAssigned) return false;

                if (this.ANullAssignment)
                {
                    // An optional but unassigned variable passes the earlier assigned-or-optional
                    // test but fails here, because a null answer needs an actual assignment whose
                    // IsNull is set.
                    if (!varItem.IsAssigned || !varItem.Assignment.IsNull) return false;
                }

                if (this.ARepetitionAssignment)
                {
                    if (!varItem.IsAssigned) return false;
                    if (!varItem.Assignment.RepetitionAnswer) return false;
                }

                // The answer is the value displayed at the declaration node. A match writes it to
                // the find text but does not end the chain, so the question filter can still
                // reject the item or replace that text.
                if (this.AssignmentTextCompareType != TextCompareTypes.None)
                {
                    if (this.AssignmentTextCompareType == TextCompareTypes.Contains)
                    {
                        // An empty AContainsText is contained in every string, so Contains with no
                        // text keeps every variable.
                        if (!varItem.ValueDisplayString(varItem.DeclarationNode).ToLower().Contains(this.AContainsText.ToLower())) return false;
                    }
                    else if (this.AssignmentTextCompareType == TextCompareTypes.Equals)
                    {
                        if (!varItem.ValueDisplayString(varItem.DeclarationNode).ToLower().Equals(this.AContainsText.ToLower())) return false;
                    }
                    rsFindText = varItem.ValueDisplayString(varItem.DeclarationNode);
                }
                if (this.QuestionTextCompareType != TextCompareTypes.None)
                {
                    // Question text comes from the screens showing the variable; a matrix variable
                    // with no screens falls back to its own name.
                    List<ScreenNode> screenNodes = varItem.xGetScreenNodes();
                    if (screenNodes != null && screenNodes.Count > 0)
                    {
                        string findText = "";
                        bool matchedFlag = false;
                        // The first screen whose overload text passes wins. If none passes,
                        // findText still holds the last screen's text, but it is discarded and
                        // false is returned.
                        foreach (ScreenNode node in screenNodes)
                        {
                            findText = node.OverloadText();
                            if (this.QuestionTextCompareType == TextCompareTypes.Contains)
                            {
                                if (!findText.ToLower().Contains(this.QContainsText.ToLower())) continue;
                                matchedFlag = true;
                                break;
                            }
                            // The Contains branch always continues or breaks, so this line runs
                            // only for Equals.
                            if (this.QuestionTextCompareType != TextCompareTypes.Equals || !findText.ToLower().Equals(this.QContainsText.ToLower())) continue;
                            matchedFlag = true;
                            break;
                        }
                        if (matchedFlag)
                        {
                            rsFindText = findText;
                            return true;
                        }
                    }
                    else if (varItem.IsInMatrix)
                    {
                        string findText = varItem.Name;
                        bool matchedFlag = false;
                        if (this.QuestionTextCompareType == TextCompareTypes.Contains)
                        {
                            if (findText.ToLower().Contains(this.QContainsText.ToLower())) matchedFlag = true;
                        }
                        else if (this.QuestionTextCompareType == TextCompareTypes.Equals)
                        {
                            if (findText.ToLower().Equals(this.QContainsText.ToLower())) matchedFlag = true;
                        }
                        if (matchedFlag)
                        {
                            rsFindText = findText;
                            return true;
                        }
                    }
                    // An active question filter with no match rejects the item, including
                    // variables that have no screens and are not in a matrix.
                    return false;
                }
                // Reached only when no question filter is set; rsFindText then holds the answer
                // text, or the caller's value if no answer comparison ran.
                return true;
            }
            return false;
        }

        public override string GetTooltipInfo()
        {
            // Example: permission and switch at All, status Assigned, kind Import and the null
            // option on give the header line, then "Berechtigung=Alle / Schaltung=Alle /
            // Status=Erledigt", then "Erledigung=Import / Nur NZ", then a trailing newline.
            string txt = "Fragen" + this.GetTootipTimeExtension() + "\n";
            // "?" remains only when a field holds a number outside the declared members, for
            // example after a cast from an integer.
            string loTemp = "?";
            switch (this.QuestionPermissionType)
            {
                case QuestionPermissionTypes.All:
                    loTemp = "Alle";
                    break;
                case QuestionPermissionTypes.PermissionSet:
                    loTemp = "zugeordnet";
                    break;
                case QuestionPermissionTypes.PermissionNotSet:
                    loTemp = "nicht zugeordnet";
                    break;
                case QuestionPermissionTypes.PermissionSetToMe:
                    loTemp = "mir zugeordnet";
                    break;
            }
            txt += "Berechtigung=" + loTemp;
            loTemp = "?";
            switch (this.QuestionSwitchType)
            {
                case QuestionSwitchTypes.All:
                    loTemp = "Alle";
                    break;
                case QuestionSwitchTypes.SwitchActive:
                    loTemp = "Aktiv";
                    break;
                case QuestionSwitchTypes.SwitchInactive:
                    loTemp = "Inaktiv";
                    break;
            }
            txt += " / Schaltung=" + loTemp;
            loTemp = "?";
            switch (this.QuestionStatusType)
            {
                case QuestionStatusTypes.All:
                    loTemp = "Alle";
                    break;
                case QuestionStatusTypes.StatusAssigned:
                    loTemp = "Erledigt";
                    break;
                case QuestionStatusTypes.StatusNotAssigned:
                    loTemp = "Offen";
                    break;
            }
            txt += " / Status=" + loTemp;
            // Assignment details are listed only under the Assigned status, whereas Match checks
            // kind, null and repetition options whatever the status.
            if (this.QuestionStatusType == QuestionStatusTypes.StatusAssigned)
            {
                loTemp = "?";
                switch (AssignmentKindType)
                {
                    case AssignmentKindTypes.All:
                        loTemp = "Alle";
                        break;
                    case AssignmentKindTypes.KindInput:
                        loTemp = "Eingabe";
                        break;
                    case AssignmentKindTypes.KindImport:
                        loTemp = "Import";
                        break;
                    case AssignmentKindTypes.KindOptional:
                        loTemp = "Optional";
                        break;
                }
                txt = txt + "\nErledigung=" + loTemp;
                if (this.ANullAssignment)
                {
                    txt += " / Nur NZ";
                }
                if (this.ARepetitionAssignment)
                {
                    txt += " / Nur Wiederholungsfragen";
                }
            }
            // These two options are each added on a line of their own, independent of the status.
            if (this.AOwnAssignment)
            {
                txt += "\nvon mir geändert";
            }
            if (this.QDocumentation)
            {
                txt += "\nNur Dokumentationsfragen";
            }
            txt += "\n";
            return txt;
        }

        public override string GetSearchShortDescription()
        {
            return "Fragen";
        }

        public override string GetSearchImageName()
        {
            return "screen";
        }
    }
}
