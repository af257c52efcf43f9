/*
 * Fills class variables with test values, clears their assignments, marks some as not applicable
 * and removes unused items and nodes, all within a container that can then be compiled. Generated
 * values come from one routine that picks a value to fit the variable's type and stamps the item
 * with a date and login; the fill, clear and reset routines gather variable nodes from the given
 * nodes or branches and apply it, or undo it, per item. The switching check uses both: it fills a
 * branch, then sets its boolean variables to the on value one at a time, refilling and asking the
 * document tree root after each step whether its values are complete. Most routines set DirtyFlag
 * when they change an item. Compiling needs a signed container with valid signatures, and variable
 * states can only be recalculated once it is compiled.
 */
using System;
using System.Windows.Forms;
using System.Linq;
using TorroBex;
using ValbeTo;

using AuditData;
using AuditData.Handler;
using AuditData.TreeNodes;
using AuditData.DatastoreItems;
using System.Collections.Generic;
using AuditData.Serializer;
using AuditData.TreeNodes.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.TreeNodes.ClassElements;
using AuditData.Handler.JumpPoints;

namespace AuditHandler
{
    public sealed partial class Container : IDisposable
    {
        /// <summary>
        /// Weist der Assignment Property eines überg. Variablen-Items einen Zufallswert (passend zum VariablenTyp) zu
        /// </summary>
        /// <param name="poVarItem"></param>
        /// <param name="pdRunDate"></param>
        /// <param name="psWinLogin"></param>
        public void SetRandomValue(BaseClassVariableItem poVarItem, DateTime pdRunDate, string psWinLogin)
        {
            // Any earlier assignment is replaced by a fresh one, and the item is stamped with the
            // given run date and login before the type switch, so an item of a type not listed
            // below still ends up with an empty assignment and new modify data.
            poVarItem.Assignment = new ClassVariableAssignment();
            poVarItem.ValueModifyDateTime = pdRunDate;
            poVarItem.ValueModifyWinLogin = psWinLogin;

            // Booleans always get true here; the switching check sets booleans itself and does not
            // call this for them.
            if (poVarItem is BooleanVariableItem)
            {
                poVarItem.Assignment.Value = true;
            }
            else if (poVarItem is NumericVariableItem)
            {
                NumericVariableNode loVarNode = (NumericVariableNode)poVarItem.DeclarationNode;
                // A format containing the euro sign gives an amount with two decimals: six of the
                // ten outcomes of rnd.Next(0, 10), namely 0 to 5, take the small range, so about
                // 60 percent of amounts stay below 7000.
                if (loVarNode.ValueFormat != null && (loVarNode.ValueFormat.Contains("€")))
                {
                    if (rnd.Next(0, 10) < 6)
                    {
                        // rnd.Next(0, 10000) yields 0 to 9999, so the amount lies between 0 and
                        // 6999.3; for example 1234 times 0.7 gives 863.8.
                        poVarItem.Assignment.Value = Convert.ToDecimal(Math.Round(rnd.Next(0, 10000) * 0.7, 2));
                    }
                    else
                    {
                        // The large range yields amounts between 0 and 699999.3.
                        poVarItem.Assignment.Value = Convert.ToDecimal(Math.Round(rnd.Next(0, 1000000) * 0.7, 2));
                    }
                }
                else if (loVarNode.ValueFormat != null && (loVarNode.ValueFormat.Contains(@",")))
                {
                    poVarItem.Assignment.Value = Convert.ToDecimal(Math.Round(rnd.Next(0, 1000000) * 0.7, 2));
                }
                else if (poVarItem.Name.ToUpper().Contains("JAHR"))
                {
                    // The upper bound of Next is exclusive, so the year lies between 2016 and
                    // 2039.
                    poVarItem.Assignment.Value = Convert.ToDecimal(rnd.Next(2016, 2040));
                }
                else
                {
                    // All other numeric variables get a whole number from 0 to 9.
                    poVarItem.Assignment.Value = Convert.ToDecimal(rnd.Next(0, 10));
                }
                NumericVariableItem loNumVarItem = (NumericVariableItem)poVarItem;
                // The generated value is clamped afterwards, and only for bounds whose Use flag is
                // set; for example, with MinValue 5 enabled, a random 3 becomes 5, and with
                // MaxValue 1000 enabled, 6999.3 becomes 1000.
                if (loNumVarItem.UseMinValue && (Convert.ToDecimal(poVarItem.Assignment.Value) < loNumVarItem.MinValue))
                {
                    poVarItem.Assignment.Value = loNumVarItem.MinValue;
                }
                if (loNumVarItem.UseMaxValue && (Convert.ToDecimal(poVarItem.Assignment.Value) > loNumVarItem.MaxValue))
                {
                    poVarItem.Assignment.Value = loNumVarItem.MaxValue;
                }
            }
            else if (poVarItem is DateTimeVariableItem)
            {
                // Date variables get the current date and time, not pdRunDate.
                poVarItem.Assignment.Value = Convert.ToDateTime(System.DateTime.Now); ;
            }
            else if (poVarItem is StringVariableItem)
            {
                StringVariableItem loStrVarItem = (StringVariableItem)poVarItem;                
                // DefaultValueList is first converted with ShortcutText2Text and trimmed; a list
                // that comes out empty falls through to a generated text.
                if (!string.IsNullOrEmpty(StringFunctions.ShortcutText2Text(loStrVarItem.DefaultValueList).Trim()))
                {
                    // The converted list is split on semicolons and one entry is chosen at random.
                    string[] laValueList = StringFunctions.ShortcutText2Text(loStrVarItem.DefaultValueList).Trim().Split(';');
                    poVarItem.Assignment.Value = laValueList[rnd.Next(0, laValueList.Count() - 1)];
                }
                else
                {
                    // Without a default list, the text is made unique by appending the running
                    // counter, for example zufallstext_3.
                    poVarItem.Assignment.Value = "zufallstext_" + mlRandomValueTextCount.ToString();                
                }
            }
            // The counter is incremented after every call, whatever the variable type.
            mlRandomValueTextCount++;
        }

        /// <summary>
        /// Gibt das BooleanItem; das am kürzesten nach unten im Baum von poNOde entfernt liegt.
        /// </summary>
        /// <param name="poNode"></param>
        /// <returns></returns>
        private BooleanVariableNode GetNextOffBooleanForActivation(BaseNode poNode, bool pbOnValue)
        {
            // Search runs depth first in child order; the first match ends the search.
            BooleanVariableNode loRetNode = null;//Ergebnis
            loRetNode = null;
            
            // Nodes whose if chain is not active are skipped together with their whole subtree, so
            // booleans in switched-off branches are never offered for switching.
            if (poNode.IsIfChainActiveForNode()) 
            {
                //Wenn Node ein Boolean Variablen-Node ist, testen ob return-Node und zurückgeben bzw. ignorieren
                if (poNode is BooleanVariableNode)
                {
                    //Prüfen ob true
                    BooleanVariableItem loBoolItem = (BooleanVariableItem)poNode.Item;                    
                    if (loBoolItem.IsAssigned)
                    {
                        // An assigned boolean qualifies only while it still holds the opposite of
                        // pbOnValue; one already switched to pbOnValue is passed over, and this is
                        // what lets the caller's loop move on and finally stop.
                        if (loBoolItem.Assignment.Value.Equals(!pbOnValue))
                        {
                            loRetNode = (BooleanVariableNode)poNode;
                        }
                    }
                    else
                    {
                        // An unassigned boolean also qualifies and is returned at once.
                        loRetNode = (BooleanVariableNode)poNode;
                    }                    
                }                

                //Wenn Return-Variable nicht gefunden wurde, dann rekursiv alle Childnodes prüfen...
                if (loRetNode == null && poNode is BaseBranchNode)
                {
                    // The loop runs over all children, but once a match has been found the null
                    // check keeps later children from being searched.
                    foreach (BaseNode loChildNode in ((BaseBranchNode)poNode).Nodes)
                    {
                        if (loRetNode == null)
                        {
                            loRetNode = GetNextOffBooleanForActivation(loChildNode, pbOnValue);
                        }
                    }
                }
            }
            return loRetNode;
        }

        /// <summary>
        /// prüft node rekursiv und befüllt wenn es eine Klassenvariable ist die keine Belegung hat und auch kein boolean ist mit einem Zufallswert
        /// </summary>
        /// <param name="poNode"></param>
        private void FillActiveVarsWithRandomValues(BaseNode poNode, string psWinLogin, DateTime pdRunDate, bool pbOnValue)
        {
            // The text counter used by SetRandomValue is reset to zero on every call, including
            // each recursive call.
            mlRandomValueTextCount = 0;
            
            // As in the switching search, inactive nodes and their subtrees are left untouched, so
            // only variables reachable through active if chains get values.
            if (poNode.IsIfChainActiveForNode())
            {
                if (poNode is BaseClassVariableNode)
                {
                    BaseClassVariableItem loVarItem = (BaseClassVariableItem)poNode.Item;
                    // Variables that already hold a value keep it, so booleans switched earlier by
                    // the caller survive a refill.
                    if (!(loVarItem.IsAssigned))
                    {
                        if (poNode is BooleanVariableNode)
                        {
                            loVarItem.Assignment = new ClassVariableAssignment();
                            // Unassigned booleans get the opposite of the on value; they are the
                            // ones GetNextOffBooleanForActivation will later find and switch.
                            loVarItem.Assignment.Value = !pbOnValue;
                            loVarItem.ValueModifyDateTime = pdRunDate;
                            loVarItem.ValueModifyWinLogin = psWinLogin;
                            // Each new value is pushed into the expression evaluator right away,
                            // so IsIfChainActiveForNode on later nodes in this same walk can
                            // already see it and newly opened branches are filled too.
                            loVarItem.SetValueToExpressionEvaluator();
                        }
                        else
                        {
                            SetRandomValue(loVarItem, pdRunDate, psWinLogin);
                            loVarItem.SetValueToExpressionEvaluator();
                        }
                    }
                }

                // Children are visited after the node itself, so a variable that opens a branch is
                // set before the branch is tested for activity.
                if (poNode is BaseBranchNode)
                {
                    foreach (BaseNode loChildNode in ((BaseBranchNode)poNode).Nodes)
                    {
                        FillActiveVarsWithRandomValues(loChildNode, psWinLogin, pdRunDate, pbOnValue);
                    }
                }
            }
        }

        private void ClearBranchVars(BaseBranchNode poBranchNode, string psWinLogin, DateTime pdRunDate)
        {
            // Every variable below the branch is cleared, whether its if chain is active or not,
            // and stamped with the run date and login.
            List<BaseClassVariableNode> loVarNodes = poBranchNode.GetAllChildNodesByTypeRecursivly<BaseClassVariableNode>();
            foreach (BaseClassVariableNode loVarNode in loVarNodes)
            {
                BaseClassVariableItem loVarItem = loVarNode.Item;
                loVarItem.Assignment = null;
                loVarItem.ValueModifyDateTime = pdRunDate;
                loVarItem.ValueModifyWinLogin = psWinLogin;
            }
        }

        private void ClearBranchVarsExceptBooleans(BaseBranchNode poBranchNode, string psWinLogin, DateTime pdRunDate)
        {
            List<BaseClassVariableNode> loVarNodes = poBranchNode.GetAllChildNodesByTypeRecursivly<BaseClassVariableNode>();
            foreach (BaseClassVariableNode loVarNode in loVarNodes)
            {
                BaseClassVariableItem loVarItem = loVarNode.Item;
                // Booleans keep their assignment so the switching state built up so far is not
                // lost between steps.
                if (!(loVarItem is BooleanVariableItem))
                {
                    loVarItem.Assignment = null;
                    loVarItem.ValueModifyDateTime = pdRunDate;
                    loVarItem.ValueModifyWinLogin = psWinLogin;
                }                
            }
        }

        /// <summary>
        /// Iteriert entweder rekursiv über Gruppe-Nodes oder schaut sich den node direkt an und ermittelt alle ClassVariablenNodes.
        /// Für jeden ClassVariablenNode wird geprüft ob es in der Dokumentstruktur einen Verweis auf den
        /// Node gibt bzw. nur auf RootNode verweisen (Back- oder Protokollvariablen) und dann nz NICHT verfügbar
        /// Gibt die Anzahl der Änderungen zurück.
        /// </summary>
        /// <param name="poADNodes"></param>
        /// <returns></returns>
        public int AddNZForVarsWithoutDocRef(List<BaseNode> poADNodes)
        {
            int liRetVal = 0;
            
            // Variables are first gathered from all input nodes: branches contribute every
            // variable below them, and a variable node contributes itself.
            List<BaseClassVariableNode> laClsVarNodes = new List<BaseClassVariableNode>();
            foreach (BaseNode loADNode in poADNodes)
            {
                BaseBranchNode loBranchNode = loADNode as BaseBranchNode;
                if (loBranchNode != null)
                {
                    List<BaseClassVariableNode> laNodes = loBranchNode.GetAllChildNodesByTypeRecursivly<BaseClassVariableNode>();
                    if (laNodes == null)
                    {
                        // A null result from a branch ends the gathering loop, so input nodes
                        // after it are not examined; variables already gathered are still checked.
                        break;
                    }
                    else
                    {
                        laClsVarNodes.AddRange(laNodes);
                    }
                }
                else if (loADNode is BaseClassVariableNode)
                {
                    laClsVarNodes.Add((BaseClassVariableNode)loADNode);
                }
            }            

            foreach (BaseClassVariableNode loClsVarNode in laClsVarNodes)
            {
                //Variable prüfen
                BaseClassVariableItem loClsVarItem = loClsVarNode.Item;
                // Variables that are already nullable are skipped and not counted.
                if (!loClsVarItem.IsNullable)
                {
                    //Prüfung ob irgendwo im Dokumentenbaum referenziert
                    //So wie im moTreeHandler.GetSetOperations wird jetzt die Prüfung über die zwischengespeicherten RefHandler vorgenommen
                    bool lbIsInDocRootNode = true;
                    // The variable counts as used in the document as soon as one of its references
                    // lies under a document tree root or a parameter tree root; references under
                    // any other root do not count.
                    foreach (KeyValuePair<Guid, BaseNode> loRef in loClsVarItem.NodesRefHandler.References)
                    {
                        if (loRef.Value.RootNode is DocumentTreeRootNode)
                        {
                            lbIsInDocRootNode = false;
                            break;  //Irgendwo im Dokumentenbaum eingebettet --> Nicht NZ setzen
                        }
                        else if (loRef.Value.RootNode is ParameterTreeRootNode)
                        {
                            lbIsInDocRootNode = false;
                            break;  //Ist ein Eingabeparameter einer Funktion --> Nicht NZ setzen
                        }
                    }

                    //Wenn Variable nicht im Dokumentbaum gefunden, NZ für Variable setzen
                    if (lbIsInDocRootNode)
                    {
                        // The variable becomes nullable with the not-applicable caption and
                        // display text, and each such change adds one to the returned count.
                        loClsVarItem.NullButtonCaption = "Nicht zutreffend";
                        loClsVarItem.NullDisplayText = "nz";
                        loClsVarItem.IsNullable = true;
                        liRetVal++;
                    }
                }
            }
            return liRetVal;
        }

        /// <summary>
        /// Wenn Abhängigkeiten von Schaltungsszenarien und Dokumentbezügen prüft. D
        /// as Szenario testet Werte im poBranchNode recursiv bei false und true für BooleanVariablen
        /// Bei okBtnClick sollte anfänglich pbInitBranch=false sein, da der Benutzer sich in diesem
        /// Moment um das Zurücksetzen kümmert.
        /// </summary>
        /// <param name="poBranchNode"></param>
        /// <param name="psWinLogin"></param>
        /// <returns></returns>
        public bool DialogSwitchDocumentDependencyCheck(Form poProgressOwnerForm, BaseBranchNode poBranchNode, string psWinLogin, bool pbInitBranch, bool pbOnValue)
        {
            // One timestamp is taken for the whole check, so every item changed here shares the
            // same modify date.
            DateTime ldModifyDateTime = System.DateTime.Now;
            List<BooleanVariableNode> loBoolNodeList = poBranchNode.GetAllChildNodesByTypeRecursivly<BooleanVariableNode>();
            // A branch without boolean variables has nothing to switch and counts as passed
            // without any change.
            if (loBoolNodeList != null && loBoolNodeList.Count > 0)
            {
                // The progress maximum is the number of boolean nodes found, which matches the
                // number of steps when each boolean is switched once.
                TorroBex.Handler.ShowProgress(poProgressOwnerForm, "Schaltungsszenarien testen", "Initialisierung...", false, loBoolNodeList.Count);
                if (pbInitBranch)
                {
                    // With pbInitBranch every variable below the branch, booleans included, is
                    // cleared first; without it the existing values are kept.
                    ClearBranchVars(poBranchNode, psWinLogin, ldModifyDateTime);
                }
                // The first fill sets unassigned booleans to the off value and everything else
                // active to random values, giving the starting scenario that is checked before any
                // switching.
                FillActiveVarsWithRandomValues(poBranchNode, psWinLogin, ldModifyDateTime, pbOnValue);
                // Completeness is checked on the whole document tree root, not only on the branch;
                // any NotCompleted result closes the progress display and returns false, leaving
                // the values of that scenario in place.
                if (_DocumentTreeHandler.RootNode.IsBranchValuesCompleted(false) == BaseBranchNode.BranchCompleteTypes.NotCompleted)
                {
                    TorroBex.Handler.CloseProgress();
                    return false;
                }

                // The loop ends when no active boolean still holds the off value or is unassigned;
                // booleans opened by an earlier switch are found by a later search, since each
                // search starts again at the branch.
                for (BooleanVariableNode loBoolNode = GetNextOffBooleanForActivation(poBranchNode, pbOnValue); loBoolNode != null; loBoolNode = GetNextOffBooleanForActivation(poBranchNode, pbOnValue))
                {
                    // Before each switch all non-boolean values in the branch are cleared, so the
                    // following fill creates fresh random values for the new scenario.
                    ClearBranchVarsExceptBooleans(poBranchNode, psWinLogin, ldModifyDateTime);
                    TorroBex.Handler.NextProgressStep("Variable '" + loBoolNode.Item.Name + "' wird geschaltet...");
                    // The boolean gets the on value and the evaluator is updated through its
                    // declaration node before refilling, so branches depending on it are active
                    // when the fill runs.
                    loBoolNode.Item.Assignment = new ClassVariableAssignment();
                    loBoolNode.Item.Assignment.Value = pbOnValue;
                    loBoolNode.Item.DeclarationNode.SetExpressionEvaluatorValue();
                    FillActiveVarsWithRandomValues(poBranchNode, psWinLogin, ldModifyDateTime, pbOnValue);
                    if (_DocumentTreeHandler.RootNode.IsBranchValuesCompleted(false) == BaseBranchNode.BranchCompleteTypes.NotCompleted)
                    {
                        TorroBex.Handler.CloseProgress();
                        return false;
                    }
                }
                // Reaching this point means every scenario passed, and the values of the last one
                // remain assigned.
                TorroBex.Handler.CloseProgress();
            }
            return true;
        }

        /// <summary>
        /// Gibt die Anzahl der Änderungen zurück.
        /// </summary>
        /// <param name="poADNodes"></param>
        /// <param name="psWinLogin"></param>
        /// <returns></returns>
        public int FillRandomData(List<BaseNode> poADNodes, string psWinLogin, bool pbIncludeSitchAndFunctionParameters)
        {
            // The returned count is the number of SetRandomValue calls made, not the number of
            // distinct variables.
            int liRetVal = 0;
            DateTime ldModifyDateTime = System.DateTime.Now;
                        
            List<BaseClassVariableNode> laClsVarNodes = new List<BaseClassVariableNode>();
            foreach (BaseNode loADNode in poADNodes)
            {
                // Only with pbIncludeSitchAndFunctionParameters are the parameter trees of
                // function nodes and if nodes searched; the same flag is also passed to the
                // recursive searches below.
                if (pbIncludeSitchAndFunctionParameters) 
                {
                    BaseClassFunctionNode loFuncNode = loADNode as BaseClassFunctionNode;
                    if (loFuncNode != null)
                    {
                        List<BaseClassVariableNode> loNodes = ((BaseClassFunctionItem)loFuncNode.Item).ParameterTreeHandler.RootNode.GetAllChildNodesByTypeRecursivly<BaseClassVariableNode>(false, pbIncludeSitchAndFunctionParameters, pbIncludeSitchAndFunctionParameters);
                        if (loNodes != null)
                        {       
                            laClsVarNodes.AddRange(loNodes);                        
                        }
                    }
                }
                if (pbIncludeSitchAndFunctionParameters)
                {
                    IfNode loIfNode = loADNode as IfNode;
                    if (loIfNode != null)
                    {
                        List<BaseClassVariableNode> loNodes = loIfNode.Item.ParameterTreeHandler.RootNode.GetAllChildNodesByTypeRecursivly<BaseClassVariableNode>(false, pbIncludeSitchAndFunctionParameters, pbIncludeSitchAndFunctionParameters);
                        if (loNodes != null)
                        {
                            laClsVarNodes.AddRange(loNodes);
                        }
                    }
                }

                BaseClassVariableNode loClsVarNode = loADNode as BaseClassVariableNode;
                if (loClsVarNode != null)
                {
                    laClsVarNodes.Add(loClsVarNode);
                }

                // A node can match more than one of these checks, and each match adds its
                // variables to the same list.
                BaseBranchNode loBranchNode = loADNode as BaseBranchNode;
                if (loBranchNode != null)
                {
                    List<BaseClassVariableNode> laNodes = loBranchNode.GetAllChildNodesByTypeRecursivly<BaseClassVariableNode>(false, pbIncludeSitchAndFunctionParameters, pbIncludeSitchAndFunctionParameters);
                    if (laNodes != null)
                    {
                        laClsVarNodes.AddRange(laNodes);
                    }
                }                

                // The list is declared outside the loop over input nodes, so this pass also
                // revisits variables gathered for earlier input nodes.
                foreach (BaseClassVariableNode loVarNode in laClsVarNodes)
                {
                    BaseClassVariableItem loClsVarItem = loVarNode.Item;
                    // A variable is filled when it is unassigned, or when its last modify login
                    // equals RANDOM, in which case its value is replaced.
                    if (!loClsVarItem.IsAssigned | loClsVarItem.ValueModifyWinLogin == "RANDOM")
                    {
                        DirtyFlag = true;
                        SetRandomValue(loClsVarItem, ldModifyDateTime, psWinLogin);
                        liRetVal++;
                    }                
                }
            }
            return liRetVal;
        }

        /// <summary>
        /// Gibt die Anzahl der Änderungen zurück.
        /// </summary>
        /// <param name="poADNodes"></param>
        /// <param name="psWinLogin"></param>
        /// <returns></returns>
        public int RemoveAssignments(List<BaseNode> poADNodes, string psWinLogin, bool pbIncludeSitchAndFunctionParameters, bool pbResetModifyInformation)
        {
            // Unlike FillRandomData, a new list is built for each input node, so each pass only
            // touches that node's variables.
            int liRetVal = 0;
            DateTime ldModifyDateTime = System.DateTime.Now;

            foreach (BaseNode loADNode in poADNodes)
            {
                List<BaseClassVariableNode> laClsVarNodes = new List<BaseClassVariableNode>();

                if (pbIncludeSitchAndFunctionParameters)
                {
                    BaseClassFunctionNode loFuncNode = loADNode as BaseClassFunctionNode;
                    if (loFuncNode != null)
                    {
                        List<BaseClassVariableNode> loNodes = ((BaseClassFunctionItem)loFuncNode.Item).ParameterTreeHandler.RootNode.GetAllChildNodesByTypeRecursivly<BaseClassVariableNode>(false, pbIncludeSitchAndFunctionParameters, pbIncludeSitchAndFunctionParameters);
                        if (loNodes != null)
                        {
                            laClsVarNodes.AddRange(loNodes);
                        }
                    }
                }
                if (pbIncludeSitchAndFunctionParameters)
                {
                    IfNode loIfNode = loADNode as IfNode;
                    if (loIfNode != null)
                    {
                        List<BaseClassVariableNode> loNodes = loIfNode.Item.ParameterTreeHandler.RootNode.GetAllChildNodesByTypeRecursivly<BaseClassVariableNode>(false, pbIncludeSitchAndFunctionParameters, pbIncludeSitchAndFunctionParameters);
                        if (loNodes != null)
                        {
                            laClsVarNodes.AddRange(loNodes);
                        }
                    }
                }

                BaseClassVariableNode loClsVarNode = loADNode as BaseClassVariableNode;
                if (loClsVarNode != null)
                {
                    laClsVarNodes.Add(loClsVarNode);
                }

                BaseBranchNode loBranchNode = loADNode as BaseBranchNode;
                if (loBranchNode != null)
                {
                    List<BaseClassVariableNode> laNodes = loBranchNode.GetAllChildNodesByTypeRecursivly<BaseClassVariableNode>(false, pbIncludeSitchAndFunctionParameters, pbIncludeSitchAndFunctionParameters);
                    if (laNodes != null)
                    {
                        laClsVarNodes.AddRange(laNodes);
                    }
                }

                foreach (BaseClassVariableNode loVarNode in laClsVarNodes)
                {
                    BaseClassVariableItem loClsVarItem = loVarNode.Item;

                    // With pbResetModifyInformation every gathered variable is reset to a
                    // never-modified state and counted, assigned or not: minimum date, empty login
                    // and empty import login.
                    if (pbResetModifyInformation)
                    {
                        DirtyFlag = true;
                        loClsVarItem.Assignment = null;
                        loClsVarItem.IsImportAssigned = false;
                        loClsVarItem.ImportInfo = null;
                        loClsVarItem.ImportSourceWinLogin = "";
                        loClsVarItem.ImportSourceModifyDate = default(DateTime);
                        loClsVarItem.ValueModifyDateTime = DateTime.MinValue;
                        loClsVarItem.ValueModifyWinLogin = "";
                        liRetVal++;
                    }
                    else if (loClsVarItem.IsAssigned)
                    {
                        DirtyFlag = true;
                        loClsVarItem.Assignment = null;
                        loClsVarItem.IsImportAssigned = false;
                        loClsVarItem.ImportInfo = null;
                        loClsVarItem.ImportSourceWinLogin = null;
                        loClsVarItem.ImportSourceModifyDate = default(DateTime);
                        loClsVarItem.ValueModifyDateTime = ldModifyDateTime;
                        loClsVarItem.ValueModifyWinLogin = psWinLogin;
                        liRetVal++;
                    }                    
                }

            }
            return liRetVal;
        }

        /// <summary>
        /// Entferne bei TableRowNode und TableCellNode die Nodenamen und setzt sie alle im Treehandler nur noch auf "". 
        /// Für TableCellNodes können die Grenznamen wieder im CellBorderSelektor von SpecialHandler befüllt werden 
        /// (siehe: Befüllung DDL mit Name Spalte 1 - Ende Spalte 2 im CellBorderSelektor von SpecialHandler)
        /// </summary>
        /// <param name="poADNodes"></param>
        public void RemoveRowAndCellNames(List<BaseNode> poADNodes)
        {
            // Branches have the names of all table rows and table cells below them emptied; any
            // other input node has its own name emptied only if it is a table row or table cell.
            foreach (BaseNode loADNode in poADNodes)
            {
                BaseBranchNode loBranchNode = loADNode as BaseBranchNode;
                if (loBranchNode != null)
                {
                    foreach (TableRowNode loTableRowNode in loBranchNode.GetAllChildNodesByTypeRecursivly<TableRowNode>())
                    {
                        loTableRowNode.Item.Name = "";
                    }
                    foreach (TableCellNode loTableCellNode in loBranchNode.GetAllChildNodesByTypeRecursivly<TableCellNode>())
                    {
                        loTableCellNode.Item.Name = "";
                    }
                }
                else
                {                    
                    if ((loADNode is TableCellNode) || (loADNode is TableRowNode))
                    {
                        loADNode.Item.Name = "";                       
                    }                    
                }
            }
        }

        public void ClearAllValues(string psWinUser, bool pbInitForFirstUse, bool pbKeepRepetitionAnswers)
        {
            // A null, empty or whitespace-only user name is rejected with an exception before any
            // item is changed.
            if (psWinUser == null || string.IsNullOrEmpty(psWinUser.Trim()))
            {
                throw new Exception("Benutzername darf nicht leer sein!");
            }
            
            DateTime loDateTime = DateTime.Now;
            
            // The dirty flag is set before the loop, so it is raised even when no item is changed.
            DirtyFlag = true;
            
            // Every class variable in the datastore is processed, not only those in a given tree.
            foreach (BaseClassVariableItem loItem in _DatastoreHandler.GetItems<BaseClassVariableItem>())
            {
                // Im KeepRepetitionsonSaveOfAssignments müssen alle Zuweisungen gelöscht werden,
                // außer Wiederholungsantworten die auf true stehen.
                bool lbIgnore = false;
                // With pbKeepRepetitionAnswers, an item whose assignment has RepetitionAnswer set
                // is left entirely unchanged, including its modify data.
                if (pbKeepRepetitionAnswers && loItem.IsAssigned && loItem.Assignment.RepetitionAnswer)
                {
                    lbIgnore = true;
                }

                if (!lbIgnore)
                {                    
                    loItem.IsImportAssigned = false;
                    loItem.ImportInfo = null;
                    loItem.Assignment = null;
                    // pbInitForFirstUse resets the modify data to a never-modified state;
                    // otherwise the items are stamped with the current time and user. In both
                    // cases the import login and import date are emptied.
                    if (pbInitForFirstUse)
                    {
                        loItem.ValueModifyDateTime = DateTime.MinValue;
                        loItem.ValueModifyWinLogin = "";
                        loItem.ImportSourceWinLogin = "";
                        loItem.ImportSourceModifyDate = default(DateTime);
                    }
                    else
                    {
                        loItem.ValueModifyDateTime = loDateTime;
                        loItem.ValueModifyWinLogin = psWinUser;
                        loItem.ImportSourceWinLogin = "";
                        loItem.ImportSourceModifyDate = default(DateTime);
                    }
                }
            }
        }

        /// <summary>
        /// Säubert alle nicht mehr benutzten Items (Tabellenzeilen/-zellen ausgenommen)
        /// </summary>
        /// <returns></returns>
        public int CleanUnusedObjects()
        {
            // The result adds the number of items removed to the number of nodes removed.
            int liCount = 0;
            List<BaseItem> laItemList = GetUnusedItems();
            if (laItemList != null && laItemList.Count > 0)
            {
                liCount += laItemList.Count;
                foreach (BaseItem loItem in laItemList)
                {
                    // Each unused item is removed from the datastore by its key, and a warning
                    // with its key, type and name is logged.
                    _DatastoreHandler.RemoveItemByKey(loItem.Key);

                    string lsLogMsg = "Item ohne Node entfernt:";
                    lsLogMsg += "\n--------------------------------";
                    lsLogMsg += "\nKey=" + loItem.Key.ToString();
                    lsLogMsg += "\nType=" + loItem.GetType().ToString();
                    lsLogMsg += "\nName=" + loItem.Name;
                    lsLogMsg += "\n--------------------------------";
                    moLogger.Warn(lsLogMsg);
                }
            }

            List<BaseNode> laNodeList = GetUnusedNodes();
            if (laNodeList != null && laNodeList.Count > 0)
            {
                liCount += laNodeList.Count;
                MessageBox.Show(Convert.ToString((laNodeList.Count)));
                foreach (BaseNode loNode in laNodeList)
                {
                    // Each unused node is removed from the node collection of its own root node,
                    // and a warning with its key and type is logged.
                    loNode.RootNode.RemoveFromNodesCollection(loNode.Key);

                    string lsLogMsg = "Node ohne Item entfernt:";
                    lsLogMsg += "\n--------------------------------";
                    lsLogMsg += "\nKey=" + loNode.Key.ToString();
                    lsLogMsg += "\nType=" + loNode.GetType().ToString();
                    lsLogMsg += "\n--------------------------------";
                    moLogger.Warn(lsLogMsg);
                }
             }
            return liCount;
        }

        public bool IsCompiled()
        {
            // Reports the state of the assembly builder, which BuildAssembly fills and
            // RecalcAllVariableStates requires.
            return _AssemblyBuilder.IsCompiled();
        }

        public GroupJumpPoint BuildAssembly()
        {
            // Legacy signatures are loaded before the signature checks below run.
            LegacySignatures.EnsureLoaded();
            if (IsSigned())
            {                
                 // Compilation runs only after both checks pass, and it receives the datastore
                 // together with the class, document and dialog tree roots.
                 if (HasValidSignatures())
                 {
                     moLogger.Info("Datei wird kompiliert");
                    GroupJumpPoint loJumpPoint = _AssemblyBuilder.Compile(_DatastoreHandler, (ClassTreeRootNode)_ClasstreeHandler.RootNode, (DocumentTreeRootNode)_DocumentTreeHandler.RootNode, (DialogTreeRootNode)_DialogTreeHandler.RootNode);
                    if (loJumpPoint == null)
                    {
                        // Variable states, including structure changes, are recalculated only when
                        // Compile returns null; a non-null jump point is returned without
                        // recalculation.
                        RecalcAllVariableStates(true);
                    }

                    return loJumpPoint;
                 }
                 else
                 {
                    // An invalid signature also stores its message in MetaData before throwing; an
                    // unsigned container throws without storing any message.
                    MetaData.LastIsInstallableStateMessage = "Der Container enthält eine ungültige Signatur und kann nicht kompiliert werden.";
                    throw new Exception("Der Container enthält eine ungültige Signatur und kann nicht kompiliert werden.");
                 }
            }
            else
            {
                throw new Exception("Der Container ist nicht signiert und kann nicht kompiliert werden.");
            }
        }

        public void RecalcAllVariableStates(bool pbIncludeStructureChanges)
        {
            // Recalculation needs a compiled assembly; otherwise it throws and no variable is
            // touched.
            if (_AssemblyBuilder.IsCompiled())
            {
                // Every class variable in the datastore recalculates its dynamic properties,
                // passing the structure-change flag on.
                DatastoreHandler.GetItems<BaseClassVariableItem>().ForEach(loVar => loVar.CalcDynamicProperties(pbIncludeStructureChanges));
            }
            else
            {
                throw new Exception("Der Container ist nicht kompiliert. Es können keinen Zustände berechnet werden.");
            }
        }
    }
}
